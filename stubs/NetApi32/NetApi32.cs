// Stands in for the Windows network-browse API (netapi32's NetServerEnum behind
// NetApi32.GetServerList, SV_101_TYPES and SERVER_INFO_101), which 011_ZendaVan's frmMain calls
// to list the network's computers. That API isn't here: this lists the computers this machine
// knows by name instead, from a hosts-format list (address, then names; '#' starts a comment).
// The appSettings key "NetApi32.HostsFile" in the program's .config points at the list (a
// relative path is taken from the program's folder); without it the list is /etc/hosts.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

public static class NetApi32
{
    public const string HostsFileSetting = "NetApi32.HostsFile";

    public enum SV_101_TYPES : uint
    {
        SV_TYPE_ALL = 0xFFFFFFFF
    }

    public struct SERVER_INFO_101
    {
        public string sv101_name;
    }

    /// <summary>Every name the list gives, once each, in the order they first appear.
    /// The list carries no server types, so every name is of every type.</summary>
    public static List<SERVER_INFO_101> GetServerList(SV_101_TYPES serverType)
    {
        string listFile = ConfigurationManager.AppSettings[HostsFileSetting];
        if (string.IsNullOrEmpty(listFile))
            listFile = "/etc/hosts";
        listFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, listFile);

        var result = new List<SERVER_INFO_101>();
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (string rawLine in File.ReadAllLines(listFile))
        {
            string line = rawLine;
            int hash = line.IndexOf('#');
            if (hash >= 0)
                line = line.Substring(0, hash);
            string[] fields = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            // fields[0] is the address; the names follow it.
            for (int i = 1; i < fields.Length; i++)
            {
                if (seen.Add(fields[i]))
                    result.Add(new SERVER_INFO_101 { sv101_name = fields[i] });
            }
        }
        return result;
    }
}
