''' <summary>
''' A favourite file or website as 010's RunFileOrWebsiteContent keeps it (and sends it as XML
''' through clsXMLSerialise).
''' </summary>
Public Class FavouritesData

    Public Enum Favourite_Type
        Global_SpecifiedFilename_Launcher
        Personal_SpecifiedFilename_Launcher
        Global_Website_Launcher
        Personal_Website_Launcher
    End Enum

    ''' <summary>
    ''' 0 to 4 are the browser choices, by their index in the caller's browser list (the tree
    ''' does not name them); a file or command line favourite is stored as 5. Every value is
    ''' named so that a favourite serialises.
    ''' </summary>
    Public Enum Browser_Type
        Browser_0
        Browser_1
        Browser_2
        Browser_3
        Browser_4
        Filename_Cmdline
    End Enum

    ''' <summary>
    ''' 0, the caller's default, grants neither list.
    ''' </summary>
    Public Enum Favourite_Access_Level
        Global_And_Personal = 1
        Global_Only = 2
    End Enum

    Public Structure Favourite_Data
        Public m_FavouriteType As Favourite_Type
        Public m_FavouriteData As String
        Public m_FavouriteExData As String
        Public m_FavouriteFriendlyName As String
        Public m_BrowserSelection As Browser_Type
    End Structure

End Class
