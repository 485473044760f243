' Translates English interface phrases into the selected language using a tab-separated phrase
' table, read from LanguageResources.txt in the program folder or else from an embedded resource.
' The constructor reads the chosen language from the current user's registry. LoadLanguageFile
' then fills the phrase list with the English text, the example column and the active language's
' column, and SortAndIndexPhrases sorts the list and records where each starting character first
' appears. GetPhrase starts its search at that recorded index, falls back to English when a
' translation is empty, fills {n} placeholders and <BR> breaks, and adds unknown phrases to the
' list. UserOveride and SystemSetLanguage change the language, store the choice as -1 (follow the
' system) or the enum value, and reload the list so the new language column is present.
Imports System.IO

Public Class clsLanguageResources

    ''' <summary>
    ''' One row of the phrase table: the English key, an example of the English text with its
    ''' placeholders filled in, and one string per supported language, each empty until set.
    ''' </summary>
    Public Class clsPhrase

        Private mEnglishVersion As String = ""
        Private mEnglishExample As String = ""
        Private mFrenchVersion As String = ""
        Private mSpanishVersion As String = ""
        Private mGermanVersion As String = ""
        Private mPortugueseVersion As String = ""
        Private mChineseVersion As String = ""
        Private mDutchVersion As String = ""
        Private mJapaneseVersion As String = ""
        Private mNorwegianVersion As String = ""
        Private mArabicVersion As String = ""
        ''' <summary>
        ''' Set to True when GetPhrase adds a phrase or stores an example for it.
        ''' </summary>
        Private mModified As Boolean = False

#Region "Constructors"
        Public Sub New()
        End Sub
#End Region

#Region "Public Functions"
        Public Function Clone() As clsPhrase
            ' MemberwiseClone makes a shallow copy, but every field is a String or a Boolean, so
            ' changing a property on the copy leaves the original unchanged.
            Return DirectCast(Me.MemberwiseClone, clsLanguageResources.clsPhrase)
        End Function
#End Region


#Region "Properties"
        Public Property Modified() As Boolean
            Get
                Return mModified
            End Get
            Set(ByVal value As Boolean)
                mModified = value
            End Set
        End Property

        Public Property EnglishExample() As String
            Get
                Return mEnglishExample
            End Get
            Set(ByVal value As String)
                mEnglishExample = value
            End Set
        End Property

        Public Property ChineseVersion() As String
            Get
                Return mChineseVersion
            End Get
            Set(ByVal value As String)
                mChineseVersion = value
            End Set
        End Property

        Public Property PortugueseVersion() As String
            Get
                Return mPortugueseVersion
            End Get
            Set(ByVal value As String)
                mPortugueseVersion = value
            End Set
        End Property

        Public Property EnglishVersion() As String
            Get
                Return mEnglishVersion
            End Get
            Set(ByVal value As String)
                mEnglishVersion = value
            End Set
        End Property

        Public Property FrenchVersion() As String
            Get
                Return mFrenchVersion
            End Get
            Set(ByVal value As String)
                mFrenchVersion = value
            End Set
        End Property

        Public Property SpanishVersion() As String
            Get
                Return mSpanishVersion
            End Get
            Set(ByVal value As String)
                mSpanishVersion = value
            End Set
        End Property

        Public Property GermanVersion() As String
            Get
                Return mGermanVersion
            End Get
            Set(ByVal value As String)
                mGermanVersion = value
            End Set
        End Property

        Public Property DutchVersion() As String
            Get
                Return mDutchVersion
            End Get
            Set(ByVal value As String)
                mDutchVersion = value
            End Set
        End Property

        Public Property JapaneseVersion() As String
            Get
                Return mJapaneseVersion
            End Get
            Set(ByVal value As String)
                mJapaneseVersion = value
            End Set
        End Property

        Public Property NorwegianVersion() As String
            Get
                Return mNorwegianVersion
            End Get
            Set(ByVal value As String)
                mNorwegianVersion = value
            End Set
        End Property

        Public Property ArabicVersion() As String
            Get
                Return mArabicVersion
            End Get
            Set(ByVal value As String)
                mArabicVersion = value
            End Set
        End Property
#End Region

#Region "Public Functions"
        ''' <summary>
        ''' Joins the fields with tabs in the same column order that LoadLanguageFile reads:
        ''' English, example, then French, Spanish, German, Portuguese, Chinese, Dutch, Japanese,
        ''' Norwegian and Arabic. A trailing tab is added, so a phrase with only English "Open" set
        ''' gives "Open" followed by eleven tabs.
        ''' </summary>
        Public Function GetPhrasesAsString() As String
            Return mEnglishVersion & vbTab & _
                   mEnglishExample & vbTab & _
                   mFrenchVersion & vbTab & _
                   mSpanishVersion & vbTab & _
                   mGermanVersion & vbTab & _
                   mPortugueseVersion & vbTab & _
                   mChineseVersion & vbTab & _
                   mDutchVersion & vbTab & _
                   mJapaneseVersion & vbTab & _
                   mNorwegianVersion & vbTab & _
                   mArabicVersion & vbTab
        End Function
#End Region

    End Class

#Region "Vars"
    Private mLanguage As Languages
    Private mPhraseList As New Generic.List(Of clsPhrase)
    ''' <summary>
    ''' Maps an Asc character code (0 to 255) to the list index where phrases starting with that
    ''' character begin. SortAndIndexPhrases fills it and GetPhrase reads it; a slot still holding 0
    ''' makes the search start at the top of the list.
    ''' </summary>
    Private charLocations(255) As Integer
    ''' <summary>
    ''' Set by GetPhrase whenever it adds a phrase or stores an example.
    ''' </summary>
    Private changesNeedSaving As Boolean = False
    ''' <summary>
    ''' True means mLanguage follows mCurrentSystemLanguage; this is stored in the registry as -1.
    ''' False means the user has pinned a language.
    ''' </summary>
    Private mUseSystemDefault As Boolean = True
    ''' <summary>
    ''' Most recent language reported by the host, through the constructor or SystemSetLanguage.
    ''' </summary>
    Private mCurrentSystemLanguage As Languages

#End Region

#Region "Properties"
    Public Property Language() As Languages
        Get
            Return mLanguage
        End Get
        Set(ByVal value As Languages)
            mLanguage = value
        End Set
    End Property
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Looks up the English phrase and returns its text in mLanguage with pVariables substituted. A
    ''' phrase that is not found is added to the list and returned in English, so every call either
    ''' finds or creates an entry.
    ''' </summary>
    Public Function GetPhrase(ByVal pEnglishPhraseToTranslate As String, ByVal pVariables() As String) As String
        Try

            If String.IsNullOrEmpty(pEnglishPhraseToTranslate) Then Return ""
            Dim firstChar As Char = pEnglishPhraseToTranslate(0)
            Dim indexOfChar As Integer = 0
            Dim x As Integer
            Dim y As Integer = 0
            ' Asc gives the character's ANSI code. A code outside 0 to 255 makes the array access
            ' below throw; that exception is swallowed and the search starts at index 0.
            Dim asccCode As Integer = Asc(firstChar)
            Dim returnVal As String = ""

            Try
                indexOfChar = charLocations(asccCode)
            Catch ex As Exception
            End Try

            'see if we can find the phrase
            For x = indexOfChar To mPhraseList.Count - 1
                ' This match is case-sensitive and ordinal-by-culture. The scan runs from the
                ' indexed start to the end of the list rather than stopping when the first
                ' character changes.
                If String.Compare(mPhraseList.Item(x).EnglishVersion, pEnglishPhraseToTranslate) = 0 Then

                    Select Case mLanguage
                        Case Languages.English
                            ' The caller's string is used directly because it is equal to the
                            ' stored English key.
                            returnVal = ParseLanguagePhrase(pEnglishPhraseToTranslate, pVariables)
                            ' Only the first fill of a "{0}" phrase is kept as its example. Later
                            ' calls with other values do not overwrite it, because the example is
                            ' no longer empty.
                            If pEnglishPhraseToTranslate.Contains("{0}") Then
                                'allows user to see the translated text so they can supply it to us
                                If mPhraseList.Item(x).EnglishExample.Length = 0 Then
                                    mPhraseList.Item(x).EnglishExample = returnVal
                                    changesNeedSaving = True
                                    mPhraseList.Item(x).Modified = True
                                End If
                            End If
                            Return returnVal

                        Case Languages.French
                            ' An empty translation falls back to the English key, so partly
                            ' translated tables still show text.
                            If mPhraseList.Item(x).FrenchVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).FrenchVersion, pVariables)
                            End If

                        Case Languages.German
                            If mPhraseList.Item(x).GermanVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).GermanVersion, pVariables)
                            End If

                        Case Languages.Chinese
                            If mPhraseList.Item(x).ChineseVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).ChineseVersion, pVariables)
                            End If

                        Case Languages.Portuguese
                            If mPhraseList.Item(x).PortugueseVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).PortugueseVersion, pVariables)
                            End If

                        Case Languages.Spanish
                            If mPhraseList.Item(x).SpanishVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).SpanishVersion, pVariables)
                            End If

                        Case Languages.Dutch
                            If mPhraseList.Item(x).DutchVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).DutchVersion, pVariables)
                            End If

                        Case Languages.Japanese
                            If mPhraseList.Item(x).JapaneseVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).JapaneseVersion, pVariables)
                            End If

                        Case Languages.Norwegian
                            If mPhraseList.Item(x).NorwegianVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).NorwegianVersion, pVariables)
                            End If

                        Case Languages.Arabic
                            If mPhraseList.Item(x).ArabicVersion.Length = 0 Then
                                Return ParseLanguagePhrase(mPhraseList.Item(x).EnglishVersion, pVariables)
                            Else
                                Return ParseLanguagePhrase(mPhraseList.Item(x).ArabicVersion, pVariables)
                            End If

                    End Select

                End If
            Next
        Catch ex As Exception
            ' An exception during the lookup is reported, and then execution continues into the
            ' add step below instead of returning.
            RaiseEvent ErrorOccurred(ex)
        End Try
        ' Control also reaches this point when the loop finishes without returning. That includes
        ' a match found while mLanguage is a value none of the cases handle, such as NotSet.
        Try
            'This phrase cannot be found so we need to add it into the list

            Dim translatedText As String = ParseLanguagePhrase(pEnglishPhraseToTranslate, pVariables)
            Dim tmpP As New clsPhrase
            tmpP.EnglishVersion = pEnglishPhraseToTranslate
            ' The example is kept only if every placeholder was filled. For example, "Saved {0}
            ' files" with {"3"} gives "Saved 3 files" and is stored; with Nothing passed the
            ' braces remain and no example is stored.
            If pEnglishPhraseToTranslate.Contains("{") AndAlso Not translatedText.Contains("{") Then
                'This is so that the user can see translated phrases that require passing values
                tmpP.EnglishExample = translatedText
            End If


            tmpP.Modified = True
            mPhraseList.Add(tmpP)
            ' The list is re-sorted so the new phrase sits in order and charLocations can direct
            ' later searches to it.
            SortAndIndexPhrases(mPhraseList)
            changesNeedSaving = True
            Return translatedText
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
            ' On failure the caller gets the untranslated English text back, with placeholders
            ' unfilled.
            Return pEnglishPhraseToTranslate
        End Try


    End Function
    ''' <summary>
    ''' Replaces each {n} with p_Variables(n) and each &lt;BR&gt; with a CR/LF line break. For
    ''' example, "Found {0} of {1}&lt;BR&gt;items" with {"3","5"} becomes "Found 3 of 5", a line
    ''' break, then "items". With Nothing, only &lt;BR&gt; is replaced. With an empty array the loop
    ''' never runs, so &lt;BR&gt; stays as typed.
    ''' </summary>
    Private Function ParseLanguagePhrase(ByVal p_Phrase As String, ByVal p_Variables() As String) As String
        If p_Phrase.Length = 0 Then Return p_Phrase
        If p_Variables Is Nothing Then
            Return Replace(p_Phrase, "<BR>", vbCrLf)
        End If
        If p_Phrase.Length = 0 Then
            Return ""
        End If
        For x As Integer = 0 To p_Variables.Length - 1
            p_Phrase = Replace(p_Phrase, "{" & x & "}", p_Variables(x))
            p_Phrase = Replace(p_Phrase, "<BR>", vbCrLf)
        Next
        Return p_Phrase
    End Function
    ''' <summary>
    ''' Clears and refills p_PhraseList from the file or the embedded resource, then sorts and
    ''' indexes it. It reads the English, example and current-language columns, so mLanguage must be
    ''' set before this is called.
    ''' </summary>
    Public Sub LoadLanguageFile(ByVal p_PhraseList As Generic.List(Of clsPhrase))

        Dim numberOfBytes As Long = 0

        Dim stTime As Long = System.Environment.TickCount

        Dim timeDiff As Integer = System.Environment.TickCount
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory & "LanguageResources.txt"
        Dim lines(0) As String
        Try
            If File.Exists(path) Then
                Dim tmpStr As String

                ' If reading fails, ErrorOccurred is raised and the current list is kept as it is.
                Try
                    ' The True argument lets StreamReader detect the file's encoding from its
                    ' byte-order mark.
                    Dim MyReader As StreamReader = New StreamReader(path, True)

                    tmpStr = MyReader.ReadToEnd()

                    ' Lines are split on CR/LF only, so a file that uses bare LF line breaks
                    ' arrives as a single line.
                    lines = Split(tmpStr, vbCrLf)
                    MyReader.Close()

                Catch ex As Exception
                    RaiseEvent ErrorOccurred(ex)
                    Exit Sub
                End Try
            Else
                ' This fallback is used only when no LanguageResources.txt exists beside the
                ' program.
                lines = Split(My.Resources.LanguageResources.ToString(), vbCrLf)
            End If

            ' The list is cleared only after the text has been read, so a failed read leaves the
            ' current phrases in place.
            p_PhraseList.Clear()

            For x As Integer = 0 To UBound(lines)
                If lines(x) <> "" Then

                    Dim colunms() As String = Split(lines(x), vbTab)
                    Try
                        Dim tmpPhrase As New clsPhrase
                        ' In a single-line If, every statement after Then belongs to the
                        ' condition, so the character count is added only when the column is
                        ' present. A line without a tab has UBound 0, so it gives a phrase with an
                        ' empty English key.
                        If UBound(colunms) > 0 Then tmpPhrase.EnglishVersion = colunms(0) : numberOfBytes += colunms(0).Length
                        If UBound(colunms) > 1 Then tmpPhrase.EnglishExample = colunms(1) : numberOfBytes += colunms(1).Length
                        ' Column indexes follow the order written by GetPhrasesAsString. Languages
                        ' other than the current one are left empty on every phrase.
                        Select Case mLanguage
                            Case Languages.French
                                If UBound(colunms) > 2 Then tmpPhrase.FrenchVersion = colunms(2) : numberOfBytes += colunms(2).Length

                            Case Languages.Spanish
                                If UBound(colunms) > 3 Then tmpPhrase.SpanishVersion = colunms(3) : numberOfBytes += colunms(3).Length

                            Case Languages.German
                                If UBound(colunms) > 4 Then tmpPhrase.GermanVersion = colunms(4) : numberOfBytes += colunms(4).Length

                            Case Languages.Portuguese
                                If UBound(colunms) > 5 Then tmpPhrase.PortugueseVersion = colunms(5) : numberOfBytes += colunms(5).Length

                            Case Languages.Chinese
                                If UBound(colunms) > 6 Then tmpPhrase.ChineseVersion = colunms(6) : numberOfBytes += colunms(6).Length

                            Case Languages.Dutch
                                If UBound(colunms) > 7 Then tmpPhrase.DutchVersion = colunms(7) : numberOfBytes += colunms(7).Length

                            Case Languages.Japanese
                                If UBound(colunms) > 8 Then tmpPhrase.JapaneseVersion = colunms(8) : numberOfBytes += colunms(8).Length

                            Case Languages.Norwegian
                                If UBound(colunms) > 8 Then tmpPhrase.NorwegianVersion = colunms(9) : numberOfBytes += colunms(9).Length

                            Case Languages.Arabic
                                If UBound(colunms) > 9 Then tmpPhrase.ArabicVersion = colunms(10) : numberOfBytes += colunms(10).Length

                        End Select

                        ' If a column access throws, that line is skipped silently and loading
                        ' carries on with the next line.
                        p_PhraseList.Add(tmpPhrase)
                    Catch ex As Exception
                    End Try
                End If
            Next

            SortAndIndexPhrases(p_PhraseList)

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sorts the list case-insensitively by English key, then records in charLocations the first
    ''' index of each starting character. For example, sorted keys "Add", "Back", "Bold" give 0 for
    ''' 'A' and 1 for 'B'.
    ''' </summary>
    Private Sub SortAndIndexPhrases(ByVal p_PhraseList As Generic.List(Of clsPhrase))
        Try
            Dim dgSort As Comparison(Of clsPhrase) = AddressOf SortPhrases
            p_PhraseList.Sort(dgSort)
            dgSort = Nothing

            Dim lastChar As Char = Nothing
            Dim tmpChar As Char = Nothing
            Dim AscCode As Integer = -1
            For x As Integer = 0 To p_PhraseList.Count - 1
                ' Empty keys sort first and are skipped, because they have no first character to
                ' index.
                If String.IsNullOrEmpty(p_PhraseList.Item(x).EnglishVersion) Then Continue For
                Try
                    tmpChar = p_PhraseList.Item(x).EnglishVersion(0)
                    ' Only a change of first character is checked, so each run of equal characters
                    ' is indexed once.
                    If tmpChar <> lastChar Then
                        lastChar = tmpChar
                        AscCode = Asc(tmpChar)
                        ' A slot is written only while it still holds 0, so an index recorded by
                        ' an earlier call stays in place across later loads and additions.
                        If charLocations(AscCode) = 0 Then charLocations(AscCode) = x
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    Public Sub SaveChanges(ByVal pReloadRESFileAfter As Boolean)
        Return

    End Sub
#End Region

    ''' <summary>
    ''' A Comparison delegate for List.Sort. Nothing sorts before any phrase, and non-null phrases
    ''' compare their English keys without regard to case.
    ''' </summary>
    Private Function SortPhrases(ByVal x As clsPhrase, ByVal y As clsPhrase) As Integer
        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're
                ' equal.
                Return 0
            Else

                ' If x is null and y is not null, y
                ' is greater.
                Return -1
            End If
        Else
            ' If x is not null...
            '
            If y Is Nothing Then
                ' ...and y is null, x is greater.
                Return 1
            Else
                ' ...and y is not null, compare the
                ' English versions of the two phrases.
                '
                Return String.Compare(x.EnglishVersion, y.EnglishVersion, True)



            End If
        End If
    End Function

#Region "Standard Functions"

    ''' <summary>
    ''' The order matters: the system language must be known before the registry is read, and the
    ''' language must be chosen before loading, because LoadLanguageFile reads only that language's
    ''' column.
    ''' </summary>
    Public Sub New(ByVal language As Languages)
        mCurrentSystemLanguage = language
        LoadLanguageFromRegistry()
        LoadLanguageFile(mPhraseList)
    End Sub

    Private Sub LoadLanguageFromRegistry()
        ' GetValue returns the default Nothing when the value is missing. It also returns Nothing
        ' when the key is missing.
        Dim value As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language", Nothing)
        If Not value Is Nothing Then
            ' -1 is the stored marker for following the system language. Any other number is cast
            ' straight to Languages.
            If CInt(value) = -1 Then
                'use the system default
                mUseSystemDefault = True
                mLanguage = mCurrentSystemLanguage
            Else
                mUseSystemDefault = False
                mLanguage = CType(value, Languages)
            End If
        Else
            ' On first run nothing is stored. mUseSystemDefault starts as True, so -1 is written,
            ' and then the system language is used.
            mLanguage = Languages.NotSet
            SaveLanguageToRegistry()
            mLanguage = mCurrentSystemLanguage
        End If
    End Sub

    Private Sub SaveLanguageToRegistry()

        ' Writes -1 while following the system. Otherwise it writes the pinned language as its
        ' integer enum value.
        If mUseSystemDefault Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language", -1)

        Else
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language", CInt(mLanguage))

        End If

    End Sub

    ''' <summary>
    ''' Applies a user's language choice: -1 means follow the system, and any other value pins that
    ''' language. The choice is saved and the phrase list reloaded. It returns False without doing
    ''' anything when the value already equals mLanguage.
    ''' </summary>
    Public Function UserOveride(ByVal languageVal As Integer) As Boolean

        If languageVal = mLanguage Then Return False


        If languageVal = -1 Then
            mUseSystemDefault = True
            mLanguage = Languages.NotSet
            SaveLanguageToRegistry()
            ' After -1 is saved, the system language becomes the active one.
            mLanguage = mCurrentSystemLanguage

        Else
            mUseSystemDefault = False
            mLanguage = CType(languageVal, Languages)
            SaveLanguageToRegistry()
        End If

        ' A reload is needed because the list holds only the previous language's column.
        LoadLanguageFile(mPhraseList)
        Return True

    End Function

    ''' <summary>
    ''' Records the language the host now reports. If the user has not pinned a language, it also
    ''' switches to it. For example, with a pinned German and a report of French, mLanguage stays
    ''' German, yet the list is reloaded and True is returned.
    ''' </summary>
    Public Function SystemSetLanguage(ByVal LanguageVal As Integer) As Boolean
        ' Stored before the early return, so a later UserOveride(-1) picks up the newest system
        ' language.
        mCurrentSystemLanguage = CType(LanguageVal, Languages)

        If LanguageVal = mLanguage Then Return False

        If mUseSystemDefault Then
            mLanguage = CType(LanguageVal, Languages)
        Else
            'we use overide
        End If
        LoadLanguageFile(mPhraseList)
        Return True
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised for exceptions caught while loading, sorting or looking up phrases. No exception
    ''' leaves these methods.
    ''' </summary>
    Public Event ErrorOccurred(ByVal pEx As Exception)

#End Region

End Class
