// Stand-in for the licence library SimpleRegister.Net.dll, which cannot be had here. It holds the
// names 020 calls and always refuses: CheckRegistration leaves every product at InValid, and Show
// opens no activation window and changes nothing. No key is read or made.
namespace SimpleRegister
{
    public enum SimpleProgram { JalnoNix, SimpleExport, SimpleSend, SimpleCoversheet, SimpleView, SimpleQB, SimpleServer, SimpleMID, LoanImporter }

    /// <summary>Only a positive value counts as a licence.</summary>
    public enum LicenseType { TransferedLicense = -2, ExpiredTrail = -1, InValid = 0, Trail = 1, Full = 2, OCR = 3, Server = 4 }

    public interface IRegObject
    {
        string GetProgramString(ref SimpleProgram program);
        string MainLicenseFilePassword { get; set; }
        string GlobalAuthorizationCodePassword { get; set; }
        string ProgramVersion { get; set; }
        int FingerPrintOptionsCode { get; set; }
        string MainLicenseFileName { get; set; }
        SimpleProgram ActiveProgram { get; set; }
        LicenseType CurrentLicense { get; }
        void Show(bool force);
        void CheckRegistration();
    }

    public class RegObject : IRegObject
    {
        public string GetProgramString(ref SimpleProgram program) { return program.ToString(); }
        public string MainLicenseFilePassword { get; set; }
        public string GlobalAuthorizationCodePassword { get; set; }
        public string ProgramVersion { get; set; }
        public int FingerPrintOptionsCode { get; set; }
        public string MainLicenseFileName { get; set; }
        public SimpleProgram ActiveProgram { get; set; }
        public LicenseType CurrentLicense { get; private set; }
        public void Show(bool force) { }
        public void CheckRegistration() { CurrentLicense = LicenseType.InValid; }
    }
}
