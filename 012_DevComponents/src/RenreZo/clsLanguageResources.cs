/*
 * Translates English phrases into a chosen language using a tab-separated phrase file, and keeps
 * the language choice in the current user's registry. GetInstance builds a shared object whose
 * constructor reads the registry setting first and then loads the file, keeping only the English
 * key, the example and the column for the active language. The phrase list is sorted ignoring
 * case, and an index of first positions by character code lets GetPhrase start its scan part way
 * down the list. A phrase that is not found is added, re-sorted and flagged as needing saving, and
 * errors are reported through ErrorOccurred instead of being thrown. UserOveride and
 * SystemSetLanguage change the active language and reload the file so that the right column is in
 * memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace RenreZo
{
    public class clsLanguageResources
    {
        /// <summary>
        /// Handlers receive the exception caught inside GetPhrase, LoadLanguageFile or
        /// SortAndIndexPhrases; those methods carry on or fall back rather than rethrow.
        /// </summary>
        public delegate void ErrorOccurredEventHandler(Exception pEx);

        public event ErrorOccurredEventHandler ErrorOccurred;

        /// <summary>
        /// The language whose column is loaded and returned by GetPhrase; it is either a user
        /// choice read from the registry or the system language, depending on mUseSystemDefault.
        /// </summary>
        private Languages mLanguage;
        /// <summary>
        /// Sorted by English key, ignoring case, after every load or addition, so that
        /// charLocations matches the positions in it.
        /// </summary>
        private List<clsPhrase> mPhraseList;
        /// <summary>
        /// Indexed by the character code of a key's first character, 256 slots; a slot holds the
        /// list position where scanning for that character starts, and 0 where nothing was
        /// recorded, which makes GetPhrase scan from the top.
        /// </summary>
        private int[] charLocations;
        /// <summary>
        /// Set when GetPhrase adds a phrase or fills in an English example; only the constructor
        /// clears it.
        /// </summary>
        private bool changesNeedSaving;
        /// <summary>
        /// True means mLanguage follows mCurrentSystemLanguage and -1 is what gets stored in the
        /// registry.
        /// </summary>
        private bool mUseSystemDefault;
        /// <summary>
        /// The language passed in as the system one; GetInstance compares its argument against this
        /// to decide whether to build a new shared object.
        /// </summary>
        private Languages mCurrentSystemLanguage;

        // -------------------------------------------------------------------------
        // The instance variable is static in order to ensure that the language
        // files are only loaded once. As this runs every time that an Taltetra
        // service (for example) starts, it is most efficient if the file is only
        // loaded once.
        // -------------------------------------------------------------------------

        private static clsLanguageResources instance;

        /// <summary>
        /// Picks a language from the two-letter name of the current UI culture, treating no, nb and
        /// nn all as Norwegian and any name not listed as English, then asks the shared instance
        /// for the phrase. Because GetInstance builds a new object when this language differs from
        /// the instance's system language, a change of UI culture between calls reloads the file.
        /// </summary>
        public static string GetPhraseStat(object strToTranslate)
        {
            string lang = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName;
            Languages language;

            switch (lang)
            {
                case "ar":
                    {
                        language = Languages.Arabic;
                        break;
                    }
                case "zh":
                    {
                        language = Languages.Chinese;
                        break;
                    }
                case "nl":
                    {
                        language = Languages.Dutch;
                        break;
                    }
                case "en":
                    {
                        language = Languages.English;
                        break;
                    }
                case "fr":
                    {
                        language = Languages.French;
                        break;
                    }
                case "de":
                    {
                        language = Languages.German;
                        break;
                    }
                case "ja":
                    {
                        language = Languages.Japanese;
                        break;
                    }
                case "no":
                    {
                        language = Languages.Norwegian;
                        break;
                    }
                case "nb":
                    {
                        language = Languages.Norwegian;
                        break;
                    }
                case "nn":
                    {
                        language = Languages.Norwegian;
                        break;
                    }
                case "pt":
                    {
                        language = Languages.Portuguese;
                        break;
                    }
                case "es":
                    {
                        language = Languages.Spanish;
                        break;
                    }
                default:
                    {
                        language = Languages.English;
                        break;
                    }
            }

            // Conversions.ToString turns the object argument into text, and the null variables
            // array means ParseLanguagePhrase only converts <BR> markers.
            return clsLanguageResources.GetInstance(language).GetPhrase(Conversions.ToString(strToTranslate), null);
        }

        /// <summary>
        /// Setting this only changes which column GetPhrase reads; it neither writes the registry
        /// nor reloads the file, so phrases fall back to English until a reload fills that column.
        /// </summary>
        public Languages Language
        {
            get
            {
                return mLanguage;
            }

            set
            {
                mLanguage = value;
            }
        }

        // This is the function used to retrieve a phrase based on the pEnglishPhraseToTranslate
        // that currently has the language language set.

        public string GetPhrase(string pEnglishPhraseToTranslate, params string[] pVariables)
        {
            string returnVal;
            char firstCharOfPhrase;
            int intStartLocation;
            int intASCIIValue;
            string thisVal;

            try
            {
                // A null or empty phrase gives an empty string before any lookup, and no phrase is
                // added for it.
                if (string.IsNullOrEmpty(pEnglishPhraseToTranslate))
                {
                    return "";
                }

                firstCharOfPhrase = pEnglishPhraseToTranslate[0];
                intStartLocation = 0;
                // Asc gives the same character code that SortAndIndexPhrases uses as the index
                // key.
                intASCIIValue = Strings.Asc(firstCharOfPhrase);
                thisVal = "";

                try
                {
                    // A code outside the 256 slots throws here, and the empty catch leaves the
                    // start at 0, so the whole list is scanned.
                    intStartLocation = charLocations[intASCIIValue];
                }
                catch (Exception ex)
                {
                }

                // The scan runs to the end of the list rather than stopping at the next first
                // character, so a start position that is too early only costs time; matching here
                // is case-sensitive, whereas the sort ignores case.
                for (int thisPhrase = intStartLocation, loopTo = mPhraseList.Count - 1; thisPhrase <= loopTo; thisPhrase++)
                {
                    if (string.Compare(mPhraseList[thisPhrase].EnglishVersion, pEnglishPhraseToTranslate) == 0)
                    {
                        // A language value with no case below, such as NotSet, returns nothing
                        // here, so the loop goes on and control reaches the add step after it.
                        switch (mLanguage)
                        {
                            case Languages.English:
                                {
                                    // In English mode the key itself is the text. When it holds
                                    // {0} and the stored example is empty, the filled-in result
                                    // becomes the example and the phrase is marked modified:
                                    // "Saved {0} files" with variables {"3"} stores and returns
                                    // "Saved 3 files".
                                    thisVal = ParseLanguagePhrase(pEnglishPhraseToTranslate, pVariables);

                                    if (pEnglishPhraseToTranslate.Contains("{0}") && mPhraseList[thisPhrase].EnglishExample.Length == 0)
                                    {
                                        mPhraseList[thisPhrase].EnglishExample = thisVal;
                                        changesNeedSaving = true;
                                        mPhraseList[thisPhrase].Modified = true;
                                    }

                                    return thisVal;
                                }

                            // Each language case uses its own column and falls back to the English
                            // key when that column is empty, which is also true of every column
                            // the loader did not read for the active language.
                            case Languages.French:
                                {
                                    if (mPhraseList[thisPhrase].FrenchVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].FrenchVersion, pVariables);
                                }

                            case Languages.Spanish:
                                {
                                    if (mPhraseList[thisPhrase].SpanishVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].SpanishVersion, pVariables);
                                }

                            case Languages.German:
                                {
                                    if (mPhraseList[thisPhrase].GermanVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].GermanVersion, pVariables);
                                }

                            case Languages.Portuguese:
                                {
                                    if (mPhraseList[thisPhrase].PortugueseVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].PortugueseVersion, pVariables);
                                }

                            case Languages.Chinese:
                                {
                                    if (mPhraseList[thisPhrase].ChineseVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].ChineseVersion, pVariables);
                                }

                            case Languages.Dutch:
                                {
                                    if (mPhraseList[thisPhrase].DutchVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].DutchVersion, pVariables);
                                }

                            case Languages.Japanese:
                                {
                                    if (mPhraseList[thisPhrase].JapaneseVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].JapaneseVersion, pVariables);
                                }

                            case Languages.Norwegian:
                                {
                                    if (mPhraseList[thisPhrase].NorwegianVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].NorwegianVersion, pVariables);
                                }

                            case Languages.Arabic:
                                {
                                    if (mPhraseList[thisPhrase].ArabicVersion.Length == 0)
                                    {
                                        return ParseLanguagePhrase(mPhraseList[thisPhrase].EnglishVersion, pVariables);
                                    }

                                    return ParseLanguagePhrase(mPhraseList[thisPhrase].ArabicVersion, pVariables);
                                }
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                // Read into a local so the null check and the call use the same delegate; after
                // the report the method goes on to the add step.
                var errEvent = ErrorOccurred;
                if (errEvent != null)
                    errEvent(ex);
            }

            // If we got to this point, the phrase must not have existed yet, so we'll add it
            // to the phrase list.

            try
            {
                // Use the pVariables parameter to replace all {} in the English Version (this is
                // done by calling the ParseLanguagePhrase function).

                string translatedPhrase = ParseLanguagePhrase(pEnglishPhraseToTranslate, pVariables);
                var newPhrase = new clsPhrase();
                newPhrase.EnglishVersion = pEnglishPhraseToTranslate;
                // The filled-in text is kept as the example only when the key has braces and all
                // of them were replaced: "{0} of {1}" with {"2"} gives "2 of {1}", which still
                // holds a brace, so no example is saved.
                if (pEnglishPhraseToTranslate.Contains("{") && !translatedPhrase.Contains("{"))
                    newPhrase.EnglishExample = translatedPhrase;
                // The new phrase carries only its English key and maybe an example; its language
                // columns stay empty, so later lookups in any language return the English text.
                newPhrase.Modified = true;
                mPhraseList.Add(newPhrase);

                // Re-sorting after each addition keeps charLocations in step with positions the
                // new entry has shifted.
                SortAndIndexPhrases(mPhraseList);

                // Now we update the variable saying that changes need saving.

                changesNeedSaving = true;
                returnVal = translatedPhrase;
            }
            catch (Exception ex)
            {
                var errOccursionEvent = ErrorOccurred;
                if (errOccursionEvent != null)
                    errOccursionEvent(ex);
                // If adding fails, the key is returned as given, without placeholder substitution.
                returnVal = pEnglishPhraseToTranslate;
            }

            return returnVal;
        }

        // This function is used for taking a translated phrase from the language file
        // and replacing all the often used variable names for the requested variable
        // values (i.e. replacing {0} with the string or number of the first item in the
        // array pVariables).

        private string ParseLanguagePhrase(string p_Phrase, string[] p_Variables)
        {
            // An empty phrase is returned before the variables are looked at.
            if (p_Phrase.Length == 0)
                return p_Phrase;

            // With no variables only <BR> markers are turned into CR LF.
            if (p_Variables == null)
                return Strings.Replace(p_Phrase, "<BR>", "\r\n", 1, -1, CompareMethod.Binary);

            // Check for the instances of {} in p_Phrase if it's "" then just return
            // the Phrase as is.

            if (p_Phrase.Length == 0)
            {
                return "";
            }

            // Do a simple run through of the potential variables and replace any instances
            // found with the corrosponding pVariables item.

            int PhraseCount = 0;

            // Each index i replaces every {i} with item i, case-sensitively, then converts <BR>
            // again, which changes nothing after the first pass. "Page {0} of {1}" with {"2","5"}
            // becomes "Page 2 of 5"; placeholders past the end of the array stay as written, and
            // an empty array leaves <BR> unconverted because the loop body never runs.
            for (int varCount = PhraseCount, loopTo = p_Variables.Length - 1; varCount <= loopTo; varCount++)
            {
                p_Phrase = Strings.Replace(p_Phrase, "{" + Conversions.ToString(varCount) + "}", p_Variables[varCount], 1, -1, CompareMethod.Binary);
                p_Phrase = Strings.Replace(p_Phrase, "<BR>", "\r\n", 1, -1, CompareMethod.Binary);
            }

            return p_Phrase;
        }

        /// <summary>
        /// Rebuilds p_PhraseList from LanguageResources.txt, resolved against the current working
        /// directory. Columns are tab-separated in this order: English key, example, French,
        /// Spanish, German, Portuguese, Chinese, Dutch, Japanese, Norwegian, Arabic, the same order
        /// GetPhrasesAsString writes.
        /// </summary>
        public void LoadLanguageFile(List<clsPhrase> p_PhraseList)
        {
            long langLength = 0;
            long fileStart = Environment.TickCount;

            int start = Environment.TickCount;
            string fileName = "LanguageResources.txt";
            // One-slot default for when the file is absent; the list is still cleared below in
            // that case.
            string[] aryLines = new string[1];

            try
            {
                // First check that our language file exists.

                if (File.Exists(fileName))
                {
                    // A read error raises ErrorOccurred and keeps the current list as it is.
                    try
                    {
                        // The true argument lets the reader detect the encoding from a byte order
                        // mark; lines are then split on CR LF only, so a file with bare LF line
                        // ends reads as one line.
                        var reader = new StreamReader(fileName, true);

                        // Read the contents of the file into the array
                        var contents = reader.ReadToEnd();

                        // split the contents of the file into lines
                        aryLines = Strings.Split(contents, "\r\n");
                        reader.Close();
                    }
                    catch (Exception ex)
                    {
                        var readErrEvent = ErrorOccurred;
                        if (readErrEvent != null)
                            readErrEvent(ex);
                        return;
                    }
                }

                // Reached after a successful read or when the file is absent, so old phrases are
                // dropped before new ones are added.
                p_PhraseList.Clear();

                // Now let's actually run through each line and form it into a clsPhrase
                // object, which will be added to the phrase list.

                int started = 0;

                // UBound gives the last index, so every line is visited, including an empty one
                // after a final CR LF.
                for (int thisLine = started, loopTo = Information.UBound(aryLines, 1); thisLine <= loopTo; thisLine++)
                {
                    if (aryLines[thisLine] != "")
                    {
                        // First split the line on the tabs so we get each language in each array element.

                        string[] aryLanguages = Strings.Split(aryLines[thisLine], "\t");
                        // A line whose parsing throws is left out and the loop goes on with the
                        // next line.
                        try
                        {
                            // A line needs at least one tab for its key to be kept: "Hello" alone
                            // gives UBound 0 and an empty key, which the indexer skips and
                            // GetPhrase never matches, while "Hello\tHi there\tBonjour" gives
                            // UBound 2, so the key, the example and, in French mode, index 2 are
                            // read.
                            var phrase = new clsPhrase();

                            // First the short form for this phrase, which is placed into the EnglishVersion.
                            if (Information.UBound(aryLanguages, 1) > 0)
                            {
                                phrase.EnglishVersion = aryLanguages[0];
                                langLength += aryLanguages[0].Length;
                            }

                            // Then get the long form for the EnglishExample, which is used to educate the
                            // users perhaps it'll help them towards better language?

                            if (Information.UBound(aryLanguages, 1) > 1)
                            {
                                phrase.EnglishExample = aryLanguages[1];
                                langLength += aryLanguages[1].Length;
                            }

                            // Now the rest of the language phrases. For each one, check if there are enough
                            // fields to allocate the string.

                            switch (mLanguage)
                            {
                                // Only the active language's column is read; the rest stay empty,
                                // which is why UserOveride and SystemSetLanguage reload the file
                                // after a change.
                                case Languages.French:
                                    {
                                        // UBound above 2 means at least three fields, so index 2
                                        // exists.
                                        if (Information.UBound(aryLanguages, 1) > 2)
                                        {
                                            phrase.FrenchVersion = aryLanguages[2];
                                            langLength += aryLanguages[2].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }

                                case Languages.Spanish:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 3)
                                        {
                                            phrase.SpanishVersion = aryLanguages[3];
                                            langLength += aryLanguages[3].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }

                                case Languages.German:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 4)
                                        {
                                            phrase.GermanVersion = aryLanguages[4];
                                            langLength += aryLanguages[4].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Portuguese:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 5)
                                        {
                                            phrase.PortugueseVersion = aryLanguages[5];
                                            langLength += aryLanguages[5].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Chinese:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 6)
                                        {
                                            phrase.ChineseVersion = aryLanguages[6];
                                            langLength += aryLanguages[6].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Dutch:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 7)
                                        {
                                            phrase.DutchVersion = aryLanguages[7];
                                            langLength += aryLanguages[7].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Japanese:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 8)
                                        {
                                            phrase.JapaneseVersion = aryLanguages[8];
                                            langLength += aryLanguages[8].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Norwegian:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 8)
                                        {
                                            phrase.NorwegianVersion = aryLanguages[9];
                                            langLength += aryLanguages[9].Length;
                                        }
                                        else
                                        {
                                                // do nothing as it's not in the array
                                            }

                                        break;
                                    }
                                case Languages.Arabic:
                                    {
                                        if (Information.UBound(aryLanguages, 1) > 9)
                                        {
                                            phrase.ArabicVersion = aryLanguages[10];
                                            langLength += aryLanguages[10].Length;
                                        }

                                        break;
                                    }
                            }

                            // Add this to the phrase list.

                            p_PhraseList.Add(phrase);
                        }
                        catch (Exception ex)
                        {
                                // words dont need to be valid, some lines wont have a full ammount of lang/translations
                            }
                    }
                }

                // Sorting and indexing after the loop lets GetPhrase use charLocations with the
                // new list.
                SortAndIndexPhrases(p_PhraseList);
            }
            catch (Exception ex)
            {
                var errEvent = ErrorOccurred;
                if (errEvent != null)
                    errEvent(ex);
            }
        }

        /// <summary>
        /// Sorts the list by English key, ignoring case, and rebuilds charLocations. Empty keys are
        /// passed over, and an error on one entry is ignored so the rest are still indexed.
        /// </summary>
        private void SortAndIndexPhrases(List<clsPhrase> p_PhraseList)
        {
            try
            {
                // List.Sort is not stable, so keys that differ only in case may come out in either
                // order.
                p_PhraseList.Sort(new Comparison<clsPhrase>(SortPhrases));
                Array.Clear(charLocations, 0, charLocations.Length);

                // currentChar holds the first character of the previous key, so a slot is looked
                // at only when that character changes.
                char currentChar = '\0';
                char newChar;
                int asciiVal = -1;

                for (int count = 0, loopTo = p_PhraseList.Count - 1; count <= loopTo; count++)
                {
                    if (string.IsNullOrEmpty(p_PhraseList[count].EnglishVersion))
                        continue;
                    try
                    {
                        newChar = p_PhraseList[count].EnglishVersion[0];

                        if (newChar != currentChar)
                        {
                            currentChar = newChar;
                            asciiVal = Strings.Asc(newChar);

                            // Only a zero slot is written, which keeps the earliest index for that
                            // character. The array is cleared before each indexing, so no entry from
                            // an earlier load or sort stays in place.
                            if (charLocations[asciiVal] == 0)
                            {
                                // For sorted keys "bee", "cat", "Cow", "cup" the slot for 'b' gets
                                // 0, 'c' gets 1 and 'C' gets 2; at "cup" the slot for 'c' already
                                // holds 1 and keeps it.
                                charLocations[asciiVal] = count;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure while sorting or clearing is reported and not rethrown.
                var errEvent = ErrorOccurred;
                if (errEvent != null)
                    errEvent(ex);
            }
        }

        public void SaveChanges(bool pReloadRESFileAfter)
        {
        }

        /// <summary>
        /// Null entries sort first; otherwise keys compare ignoring case under the current culture,
        /// with a null key before any text.
        /// </summary>
        private int SortPhrases(clsPhrase x, clsPhrase y)
        {
            if (x == null)
            {
                if (y == null)
                {
                    return 0;
                }

                return -1;
            }

            if (y == null)
                return 1;
            int retval = string.Compare(x.EnglishVersion, y.EnglishVersion, true);
            return retval;
        }

        /// <summary>
        /// Returns the shared object, building a new one on first use or when the argument differs
        /// from the instance's mCurrentSystemLanguage. A new object reads the registry and file
        /// again, and neither ErrorOccurred handlers nor phrases added to the old one carry over.
        /// </summary>
        public static clsLanguageResources GetInstance(Languages language)
        {
            // Only create the object once, or again when the system language changes.
            if (instance == null)
            {
                instance = new clsLanguageResources(language);
            }
            else if (instance.mCurrentSystemLanguage != language)
            {
                instance = new clsLanguageResources(language);
            }

            return instance;
        }

        /// <summary>
        /// One row of the phrase file: the English key, an example, one text per language and a
        /// Modified flag set when GetPhrase creates or changes the row.
        /// </summary>
        public class clsPhrase
        {
            // These are the languages in which the phrases can be translated into.

            private string mEnglishVersion;
            private string mEnglishExample;
            private string mFrenchVersion;
            private string mSpanishVersion;
            private string mGermanVersion;
            private string mPortugueseVersion;
            private string mChineseVersion;
            private string mDutchVersion;
            private string mJapaneseVersion;
            private string mNorwegianVersion;
            private string mArabicVersion;
            private bool mModified;

            /// <summary>
            /// Every text starts empty, so the Length checks in GetPhrase work on columns the
            /// loader did not set.
            /// </summary>
            public clsPhrase()
            {
                mEnglishVersion = "";
                mEnglishExample = "";
                mFrenchVersion = "";
                mSpanishVersion = "";
                mGermanVersion = "";
                mPortugueseVersion = "";
                mChineseVersion = "";
                mDutchVersion = "";
                mJapaneseVersion = "";
                mNorwegianVersion = "";
                mArabicVersion = "";
                mModified = false;
            }

            public clsPhrase Clone()
            {
                // A shallow copy; as strings are immutable, setting a property on the copy leaves
                // the original unchanged.
                return (clsPhrase)MemberwiseClone();
            }

            /// <summary>
            /// Set for phrases that GetPhrase created or gave an example; the loader leaves it
            /// false.
            /// </summary>
            public bool Modified
            {
                get
                {
                    return mModified;
                }

                set
                {
                    mModified = value;
                }
            }

            public string EnglishExample
            {
                get
                {
                    return mEnglishExample;
                }

                set
                {
                    mEnglishExample = value;
                }
            }

            public string ChineseVersion
            {
                get
                {
                    return mChineseVersion;
                }

                set
                {
                    mChineseVersion = value;
                }
            }

            public string PortugueseVersion
            {
                get
                {
                    return mPortugueseVersion;
                }

                set
                {
                    mPortugueseVersion = value;
                }
            }

            public string EnglishVersion
            {
                get
                {
                    return mEnglishVersion;
                }

                set
                {
                    mEnglishVersion = value;
                }
            }

            public string FrenchVersion
            {
                get
                {
                    return mFrenchVersion;
                }

                set
                {
                    mFrenchVersion = value;
                }
            }

            public string SpanishVersion
            {
                get
                {
                    return mSpanishVersion;
                }

                set
                {
                    mSpanishVersion = value;
                }
            }

            public string GermanVersion
            {
                get
                {
                    return mGermanVersion;
                }

                set
                {
                    mGermanVersion = value;
                }
            }

            public string DutchVersion
            {
                get
                {
                    return mDutchVersion;
                }

                set
                {
                    mDutchVersion = value;
                }
            }

            public string JapaneseVersion
            {
                get
                {
                    return mJapaneseVersion;
                }

                set
                {
                    mJapaneseVersion = value;
                }
            }

            public string NorwegianVersion
            {
                get
                {
                    return mNorwegianVersion;
                }

                set
                {
                    mNorwegianVersion = value;
                }
            }

            public string ArabicVersion
            {
                get
                {
                    return mArabicVersion;
                }

                set
                {
                    mArabicVersion = value;
                }
            }

            // This function is used to return the phrases in the form of a string for easy
            // writing to file.

            public string GetPhrasesAsString()
            {
                // Fields follow the column order LoadLanguageFile reads, and the trailing tab
                // makes a split of the result give twelve fields, the last one empty; a tab inside
                // any text would shift the columns when read back.
                string final = mEnglishVersion + "\t" + mEnglishExample + "\t" + mFrenchVersion + "\t" + mSpanishVersion + "\t" + mGermanVersion + "\t"+ 
                    mPortugueseVersion + "\t" + mChineseVersion + "\t" + mDutchVersion + "\t" + mJapaneseVersion + "\t" + mNorwegianVersion + "\t"+ 
                    mArabicVersion + "\t";
                return final;
            }
        }

        // This constructor builds a list of the available languages, which is just a shortcut for
        // allowing faster translating then by looping through the entire list each phrase we wish
        // to translate.

        public clsLanguageResources(Languages language)
        {
            mPhraseList = new List<clsPhrase>();
            // One slot per single-byte character code; it must exist before the load because
            // SortAndIndexPhrases clears it.
            charLocations = new int[256];
            changesNeedSaving = false;
            // Starting as true means a missing registry value is written as -1, following the
            // system language.
            mUseSystemDefault = true;
            mCurrentSystemLanguage = language;
            // The registry is read before the file because LoadLanguageFile keeps only the column
            // for mLanguage.
            LoadLanguageFromRegistry();
            LoadLanguageFile(mPhraseList);
        }

        private void LoadLanguageFromRegistry()
        {
            // GetValue yields null here both when the key and when the value are absent, since
            // null is the default passed in.
            var languageSetting = My.MyProject.Computer.Registry.GetValue(@"HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language",null);

            if (languageSetting != null)
            {
                // -1 means follow the system language; any other number is cast straight to
                // Languages, and a value that cannot be converted to an integer throws out of the
                // constructor.
                if (Conversions.ToInteger(languageSetting) == -1)
                {
                    mUseSystemDefault = true;
                    mLanguage = mCurrentSystemLanguage;
                }
                else
                {
                    mUseSystemDefault = false;
                    mLanguage = (Languages)Conversions.ToInteger(languageSetting);
                }
            }
            else
            {
                // mUseSystemDefault is still true from the constructor, so SaveLanguageToRegistry
                // writes -1 whatever mLanguage holds; the active language then becomes the system
                // one.
                mLanguage = Languages.NotSet;
                SaveLanguageToRegistry();
                mLanguage = mCurrentSystemLanguage;
            }
        }

        /// <summary>
        /// Writes -1 when following the system, otherwise the enum's integer value, to the same
        /// value LoadLanguageFromRegistry reads.
        /// </summary>
        private void SaveLanguageToRegistry()
        {
            if (mUseSystemDefault)
            {
                My.MyProject.Computer.Registry.SetValue(@"HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language", -1);
            }
            else
            {
                My.MyProject.Computer.Registry.SetValue(@"HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3", "Language", (int)mLanguage);
            }
        }

        /// <summary>
        /// Applies a user choice: -1 returns to the system language and any other value fixes the
        /// language. When the value equals the active language it returns false without saving or
        /// reloading, even if that language is only active as the system default, so
        /// mUseSystemDefault stays as it was. Otherwise it writes the registry, reloads the file
        /// for the new column and returns true.
        /// </summary>
        public bool UserOveride(int languageVal)
        {
            if (languageVal == (int)mLanguage)
            {
                return false;
            }

            if (languageVal == -1)
            {
                mUseSystemDefault = true;
                mLanguage = Languages.NotSet;
                SaveLanguageToRegistry();
                mLanguage = mCurrentSystemLanguage;
            }
            else
            {
                mUseSystemDefault = false;
                mLanguage = (Languages)languageVal;
                SaveLanguageToRegistry();
            }

            LoadLanguageFile(mPhraseList);
            return true;
        }

        /// <summary>
        /// Records a new system language and returns false if it already matches the active one.
        /// Otherwise the active language follows it only when mUseSystemDefault is set, yet the
        /// file is reloaded and true returned either way. As mCurrentSystemLanguage changes, a
        /// later GetInstance call with the old language builds a new object.
        /// </summary>
        public bool SystemSetLanguage(int LanguageVal)
        {
            mCurrentSystemLanguage = (Languages)LanguageVal;
            if (LanguageVal == (int)mLanguage)
            {
                return false;
            }

            if (mUseSystemDefault)
                mLanguage = (Languages)LanguageVal;
            LoadLanguageFile(mPhraseList);
            return true;
        }
    }
}
