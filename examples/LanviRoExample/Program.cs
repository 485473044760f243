// Example for 012 LanviRo: reads contacts from a file, one a line: name|username|description|image
// file (the last two may be left empty; # starts a comment). Runs the Confide dialogs - welcome,
// choose up to MAX contacts (default 1), write the report to them - then asks with MessageBox2Btns
// whether to send it, and prints what the dialogs hand back.
// Usage: LanviRoExample.exe CONTACTS-FILE [MAX]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using LanviRo;
using Contact = ApplicationDataDLL.clsApplicationData.clsTaltetraSettings.clsSharpContact;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.Error.WriteLine("usage: LanviRoExample.exe CONTACTS-FILE [MAX]");
            return 2;
        }
        List<Contact> contacts = File.ReadAllLines(args[0])
            .Where(l => l.Trim().Length > 0 && !l.StartsWith("#"))
            .Select(l => l.Split('|'))
            .Select(f => new Contact { name = f[0], username = f[1], desc = f.Length > 2 ? f[2] : "", imgLocation = f.Length > 3 ? f[3] : "" })
            .ToList();
        Application.EnableVisualStyles();

        var welcome = new FrmConfideWelcome();
        welcome.setWelcomeText("Tell a member of staff about something that worries you.");
        bool go = welcome.ShowDialog() == DialogResult.OK;
        Console.WriteLine("welcome: " + (go ? "Continue" : "Exit"));
        if (!go) return 1;

        var list = new frmConfideListUsers(contacts, "Choose who to tell");
        list.setMaxSelection(args.Length > 1 ? int.Parse(args[1]) : 1);
        go = list.ShowDialog() == DialogResult.OK;
        string[] chosen = list.getUsers();
        Console.WriteLine("contacts: " + (go ? string.Join(",", chosen) : "Cancel"));
        if (!go) return 1;

        var report = new FrmReportConfide { loc = welcome.loc };
        report.setSharpContacts(contacts.Where(c => chosen.Contains(c.username)).ToList());
        go = report.ShowDialog() == DialogResult.OK;
        Console.WriteLine("report: " + (go ? "Submit" : "Cancel"));
        if (!go) return 1;
        Console.WriteLine("getIssue: " + report.getIssue());
        Console.WriteLine("getSendTo: " + report.getSendTo());
        Console.WriteLine("IsAnonymous: " + report.IsAnonymous());
        Console.WriteLine("getContactDetails: " + report.getContactDetails());

        MessageResult send = MessageBox2Btns.Show(null, "Send this report now?", "Confide", "Send", "Keep", true, StartingPosition.AboveMouse);
        Console.WriteLine("send: " + send);
        return 0;
    }
}
