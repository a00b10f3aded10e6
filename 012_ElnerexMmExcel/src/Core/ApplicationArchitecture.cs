namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// Unknown is the first member, so a default-initialized value reads as Unknown rather than as
    /// a real architecture.
    /// </summary>
    enum ApplicationArchitecture {
        Unknown,
        X86,
        Amd64
    }
}
