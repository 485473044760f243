// Stands in for the remote MSI install step of 011_ZendaVan (copying an MSI to another computer
// and running it there with the given credentials), which commands other machines and isn't
// rebuilt. It takes the computer, the package, the msiexec arguments and the credentials, works
// through the steps the real one reports (connect, copy, install) with what it can do on this
// machine, and returns the Windows/MSI result code the step would end with:
//   connect: the computer's name must resolve, else 53 (the network path was not found);
//   copy:    the package must open and read to its end, else 1619 (package could not be opened);
//   install: the package must be an installer database (an OLE compound file), else 1620
//            (package invalid), and the arguments must have balanced quotes, else 1639 (invalid
//            command line); then 0. Nothing is installed anywhere.
// A cancel asked for between steps ends it with 1602 (user exit). The credentials are taken as
// the real step takes them; nothing here can check them.
using System;
using System.IO;
using System.Net;

namespace RemoteInstall
{
    public enum InstallStep
    {
        Connecting,
        Copying,
        Installing
    }

    public static class RemoteMsi
    {
        public const int Success = 0;
        public const int BadNetPath = 53;
        public const int UserExit = 1602;
        public const int PackageOpenFailed = 1619;
        public const int PackageInvalid = 1620;
        public const int InvalidCommandLine = 1639;

        private static readonly byte[] CompoundFileSignature = { 0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1 };

        public static int Install(string computer, string msiPath, string msiArguments, string username, string password,
                                  Action<InstallStep> report, Func<bool> cancelled)
        {
            if (cancelled()) return UserExit;
            report(InstallStep.Connecting);
            try
            {
                if (Dns.GetHostAddresses(computer).Length == 0) return BadNetPath;
            }
            catch (Exception)
            {
                return BadNetPath;
            }

            if (cancelled()) return UserExit;
            report(InstallStep.Copying);
            byte[] package;
            try
            {
                package = File.ReadAllBytes(msiPath);
            }
            catch (Exception)
            {
                return PackageOpenFailed;
            }

            if (cancelled()) return UserExit;
            report(InstallStep.Installing);
            if (package.Length < CompoundFileSignature.Length) return PackageInvalid;
            for (int i = 0; i < CompoundFileSignature.Length; i++)
            {
                if (package[i] != CompoundFileSignature[i]) return PackageInvalid;
            }
            if ((msiArguments ?? "").Split('"').Length % 2 == 0) return InvalidCommandLine;
            return Success;
        }
    }
}
