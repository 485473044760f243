''' <summary>
''' The operating system a client reports. 010's RCcontrol and RoomView name the Mac and the
''' Chrome client differently, so both names are kept, each pair on one value.
''' </summary>
Public Enum OperatingSystemType
    WinNT
    Win2000
    WinXP
    Win2003
    WinVE
    Win2008
    Win7
    Win8
    Linux
    BSD
    NetBSD
    OpenBSD
    Solaris
    OpenSolaris
    NetWare
    VMS
    MacOSX
    Mac = MacOSX
    iOS
    GoogleChrome
    Chromebook = GoogleChrome
End Enum
