namespace Elnerex.AddInLibrary.Data {
    /// <summary>
    /// Unknown is the first member, so a default-initialized value reads as Unknown rather than as
    /// a real architecture.
    /// </summary>
    public enum ApplicationArchitecture {
        Unknown,
        X86,
        Amd64,
        // Names the Word add-in uses for the same two values.
        x86 = X86,
        x64 = Amd64
    }
}
