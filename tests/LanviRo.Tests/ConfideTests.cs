using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LanviRo;
using Xunit;
using Contact = ApplicationDataDLL.clsApplicationData.clsTaltetraSettings.clsSharpContact;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LanviRo.Tests
{
    public class ConfideTests
    {
        internal static T Field<T>(object form, string name)
        {
            return (T)form.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(form);
        }

        internal static void Click(object form, string button)
        {
            Field<Button>(form, button).PerformClick();
        }

        static List<Contact> Contacts()
        {
            return new List<Contact>
            {
                new Contact { name = "Cara Diaz", username = "cdiaz", desc = "Form tutor" },
                new Contact { name = "Ann Lee", username = "alee", desc = "Head of Year" },
                new Contact { name = "", username = "bstone", desc = "Counsellor" },
            };
        }

        static SharpContactDisplay[] Tiles(Control panel)
        {
            return panel.Controls.OfType<SharpContactDisplay>().OrderBy(t => t.Top).ToArray();
        }

        /// <summary>A click on a contact tile.</summary>
        static void Tick(SharpContactDisplay tile)
        {
            tile.GetType().GetMethod("lblCheck_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(tile, new object[] { tile, EventArgs.Empty });
        }

        static FrmReportConfide Report(List<Contact> to, string issue)
        {
            var report = new FrmReportConfide();
            report.setSharpContacts(to);
            report.Show();
            Field<TextBox>(report, "txtIssue").Text = issue;
            return report;
        }

        [Fact]
        public void WelcomeThenContactsUpToTheMaximumThenTheReport()
        {
            using (var exit = new FrmConfideWelcome())
            {
                exit.Show();
                Click(exit, "btncancel");
                Assert.Equal(DialogResult.Cancel, exit.DialogResult);
            }
            var welcome = new FrmConfideWelcome();
            welcome.Show();
            welcome.Location = new Point(30, 40);
            Click(welcome, "btnContinue");
            Assert.Equal(DialogResult.OK, welcome.DialogResult);
            Assert.Equal(new Point(30, 40), welcome.loc);

            var list = new frmConfideListUsers(Contacts(), "Who should read it?");
            list.setMaxSelection(2);
            list.Show();
            SharpContactDisplay[] tiles = Tiles(Field<Control>(list, "pnlSharpUsers"));
            Assert.Equal(new[] { "Ann Lee", "bstone", "Cara Diaz" }, tiles.Select(t => t.lblName.Text));
            Assert.False(Field<Button>(list, "btnAccept").Enabled);
            Tick(tiles[2]);
            Tick(tiles[0]);
            Tick(tiles[1]);
            Assert.Equal(new[] { "alee", "cdiaz" }, list.getUsers());
            Click(list, "btnAccept");
            Assert.Equal(DialogResult.OK, list.DialogResult);

            // The one chosen contact starts ticked; the report is anonymous unless unticked.
            var report = Report(Contacts().Take(1).ToList(), "Someone took my bag");
            Click(report, "btnSubmit");
            Assert.Equal(DialogResult.OK, report.DialogResult);
            Assert.Equal("Someone took my bag", report.getIssue());
            Assert.Equal("cdiaz", report.getSendTo());
            Assert.True(report.IsAnonymous());
            Assert.Equal("", report.getContactDetails());

            report = Report(Contacts().Take(1).ToList(), "Someone took my bag");
            Field<CheckBox>(report, "chkAnonYes").Checked = false;
            Field<TextBox>(report, "txtConName").Text = "Dan";
            Field<TextBox>(report, "txtConEmail").Text = "dan@school.org";
            Field<CheckBox>(report, "chkEmail").Checked = true;
            Click(report, "btnSubmit");
            Assert.Equal(DialogResult.OK, report.DialogResult);
            Assert.False(report.IsAnonymous());
            Assert.Equal("Name: Dan\r\nEmail: dan@school.org\r\nPhone: <blank>\r\nTo be contacted: email, ", report.getContactDetails());
        }

        [Fact]
        public void TheReportRefusesWhatItsChecksFail()
        {
            var report = Report(Contacts(), "abcd");
            Func<string> submit = () =>
            {
                Click(report, "btnSubmit");
                if (!Field<Panel>(report, "messagePanel").Visible) return null;
                Click(report, "OkBtn");
                return Field<Label>(report, "lblMessage").Text;
            };
            Assert.Equal("You must send your Report to a minimum of 1 user", submit());
            Tick(Tiles(Field<Control>(report, "pnlSendTo"))[1]);
            Assert.Equal("Please type a longer description of your Issue", submit());
            Field<TextBox>(report, "txtIssue").Text = "abcde";
            Field<CheckBox>(report, "chkAnonYes").Checked = false;
            Field<TextBox>(report, "txtConName").Text = "Al";
            Assert.Equal("Please type a contact name longer than 2 characters", submit());
            Field<TextBox>(report, "txtConName").Text = "Ali";
            Field<TextBox>(report, "txtConEmail").Text = "a@school.org";
            Assert.Equal("Please enter a valid contact email address", submit());
            Field<TextBox>(report, "txtConEmail").Text = "al@school.org";
            // The phone box takes digits only, so letters leave it empty.
            var phone = Field<MaskedTextBox>(report, "txtConPhone");
            phone.Text = "abc";
            Field<CheckBox>(report, "chkPhone").Checked = true;
            Assert.Equal("Please enter a numeric phone number", submit());
            phone.Text = "0123456";
            Assert.Null(submit());
            Assert.Equal(DialogResult.OK, report.DialogResult);
            Assert.Equal("alee", report.getSendTo());
        }

        [Fact]
        public void AMissingPictureOrANameWithNoPictureLeavesTheContactsShown()
        {
            var to = new List<Contact> { new Contact { name = "Ann Lee", username = "alee", desc = "", imgLocation = "/nonexistent/alee.png" } };
            var list = new frmConfideListUsers(to, "Who should read it?");
            list.setImages("x\u0001alee");
            Assert.Single(Tiles(Field<Control>(list, "pnlSharpUsers")));
            Report(to, "abcd").setImages("x\u0001alee");
        }
    }
}
