namespace RenreZo
{
    /// <summary>
    /// The languages a phrase can be translated into, numbered as 007_DorbeRo's Languages.vb
    /// (the numbers are stored in the registry and passed to SystemSetLanguage/UserOveride).
    /// </summary>
    public enum Languages
    {
        NotSet = -1,
        English = 0,
        French,
        Spanish,
        German,
        Portuguese,
        Chinese,
        Dutch,
        Japanese,
        Norwegian,
        Arabic
    }
}
