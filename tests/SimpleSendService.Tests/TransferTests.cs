/*
 * Integration tests drive the send service against real servers on the loopback address. An xUnit
 * class fixture starts a Python FTP server and a Python SMTP debugging sink once for every test in
 * the class. It waits until both ports accept connections and kills both processes when disposed.
 * Each test builds a project whose file set holds two text files, adds an FTP or mail transfer,
 * and runs it through ServiceTests. The test then checks the server side (uploaded files or
 * captured mail text), the run log, and whether the files were moved.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Xunit;

public class TransferTests : IClassFixture<TransferTests.Servers>
{
    /// <summary>An FTP server (user "send", password "secret") and an SMTP sink on 127.0.0.1.</summary>
    public class Servers : IDisposable
    {
        public readonly string FtpRoot = ServiceTests.NewDir("ftp");
        public readonly int FtpPort = FreePort(), SmtpPort = FreePort();
        readonly StringBuilder m_mail = new StringBuilder();
        readonly Process m_ftp, m_smtp;

        public Servers()
        {
            // The credentials given here ("send"/"secret") are the ones Ftp must pass for a login
            // to succeed; -w lets the login write uploads under FtpRoot.
            m_ftp = Python(string.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d \"{1}\" -u send -P secret", FtpPort, FtpRoot));
            // The -u flag turns off Python's output buffering, so each line the debugging server
            // prints about a message reaches the handler below as soon as it is written.
            m_smtp = Python(string.Format("-u -m smtpd -n -c DebuggingServer 127.0.0.1:{0}", SmtpPort));
            // Output lines arrive on a background thread while tests read Mail, so every access to
            // the builder is locked.
            m_smtp.OutputDataReceived += (s, e) => { lock (m_mail) m_mail.AppendLine(e.Data); };
            m_smtp.BeginOutputReadLine();
            // The constructor returns only after both servers accept TCP connections, so the first
            // test does not race the process startup.
            WaitFor(FtpPort);
            WaitFor(SmtpPort);
        }

        public string Mail
        {
            // The fixed half-second wait gives the SMTP sink time to print the last message before
            // the snapshot is taken.
            get { Thread.Sleep(500); lock (m_mail) return m_mail.ToString(); }
        }

        static Process Python(string args)
        {
            return Process.Start(new ProcessStartInfo("/usr/bin/python3", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
        }

        static int FreePort()
        {
            // Binding to port 0 lets the OS choose a free port; the listener is stopped so the
            // Python server can bind that port number.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        static void WaitFor(int port)
        {
            // This retries every 100 ms. Attempts i = 0 to 100 sleep after failing, and the 102nd
            // failure rethrows, which is roughly ten seconds in all.
            for (int i = 0; ; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) return; }
                catch (SocketException) { if (i > 100) throw; Thread.Sleep(100); }
            }
        }

        public void Dispose()
        {
            m_ftp.Kill();
            m_smtp.Kill();
        }
    }

    readonly Servers m_servers;

    public TransferTests(Servers servers)
    {
        m_servers = servers;
    }

    string Project(string dir, string transfer)
    {
        string src = Path.Combine(dir, "in");
        Directory.CreateDirectory(src);
        File.WriteAllText(Path.Combine(src, "a.txt"), "alpha");
        File.WriteAllText(Path.Combine(src, "b.txt"), "beta");
        // Moved files land in dir/sent, which the tests use to tell a completed transfer from a
        // failed one.
        return ServiceTests.Project(dir, ServiceTests.FileSet("In", src, "<MoveFiles>true</MoveFiles><MovePath>" + Path.Combine(dir, "sent") + "</MovePath>") + transfer);
    }

    string Ftp(string password)
    {
        // Passing "secret" matches the fixture's account; any other password makes the server
        // refuse the login.
        return string.Format("<FtpTransfer Name=\"Up\" Host=\"127.0.0.1\" Port=\"{0}\" User=\"send\" Password=\"{1}\"><Item FileSet=\"In\" Destination=\"upload\"/></FtpTransfer>", m_servers.FtpPort, password);
    }

    string Mail(string kind, string attributes, string item)
    {
        // The kind becomes the element name, and the attributes are inserted as-is into the
        // opening tag.
        return string.Format("<{0} Name=\"Mail\" Server=\"127.0.0.1\" Port=\"{1}\" From=\"send@example.com\" Subject=\"Files\" {2}>{3}</{0}>", kind, m_servers.SmtpPort, attributes, item);
    }

    [Fact]
    public void FtpUploadsTheFileSetThenMovesIt()
    {
        string dir = ServiceTests.NewDir("ftpup");
        ServiceTests.Run(Project(dir, Ftp("secret")));

        Assert.Equal("alpha", File.ReadAllText(Path.Combine(m_servers.FtpRoot, "upload", "a.txt")));
        Assert.Equal("beta", File.ReadAllText(Path.Combine(m_servers.FtpRoot, "upload", "b.txt")));
        Assert.True(File.Exists(Path.Combine(dir, "sent", "a.txt")));
        Assert.False(File.Exists(Path.Combine(dir, "in", "a.txt")));
    }

    [Fact]
    public void RefusedFtpLoginIsLoggedAndTheFilesStay()
    {
        string dir = ServiceTests.NewDir("ftpbad"), debugLog = Path.Combine(dir, "debug.log");
        // The debug log path is set before the run so the FTP dialog gets recorded, and the
        // finally block resets the value even if the run throws.
        Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\SimpleSend", "SendDebugLog", debugLog);
        try
        {
            ServiceTests.Run(Project(dir, Ftp("wrong")));
        }
        finally
        {
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\SimpleSend", "SendDebugLog", "");
        }

        string log = File.ReadAllText(Path.Combine(dir, "log", "run.log"));
        Assert.Contains("Error while transferring " + Path.Combine(dir, "in", "a.txt"), log);
        Assert.Contains("was not moved due to a previous error", log);
        Assert.True(File.Exists(Path.Combine(dir, "in", "a.txt")));
        Assert.True(File.Exists(Path.Combine(dir, "in", "b.txt")));
        // 530 is the FTP reply for a refused login.
        Assert.Contains("FTP Dialog: < 530", File.ReadAllText(debugLog));
    }

    [Fact]
    public void EMailSendsTheFilesAttachedToTheItemsAddresses()
    {
        string dir = ServiceTests.NewDir("email");
        ServiceTests.Run(Project(dir, Mail("EMailTransfer", "", "<Item FileSet=\"In\" Destination=\"ann@example.com;bob@example.com\"/>")));

        string mail = m_servers.Mail;
        // The item's semicolon-separated Destination appears comma-separated in the To header,
        // while the log keeps the original string.
        Assert.Contains("To: ann@example.com, bob@example.com", mail);
        Assert.Contains("filename=a.txt", mail);
        Assert.Contains("filename=b.txt", mail);
        Assert.Contains("Email sent to ann@example.com;bob@example.com", File.ReadAllText(Path.Combine(dir, "log", "run.log")));
        Assert.True(File.Exists(Path.Combine(dir, "sent", "b.txt")));
    }

    [Fact]
    public void AutomailerMailsTheListOfFilesToEachAddress()
    {
        string dir = ServiceTests.NewDir("auto");
        ServiceTests.Run(Project(dir, Mail("Automailer", "To=\"ops@example.com\"", "<Body>Sent today:</Body>")));

        string mail = m_servers.Mail;
        Assert.Contains("To: ops@example.com", mail);
        // The Automailer body lists each file's path under the "in" folder, indented by two
        // spaces.
        Assert.Contains("  " + Path.Combine(dir, "in", "b.txt"), mail);
        Assert.Contains("Email sent to ops@example.com", File.ReadAllText(Path.Combine(dir, "log", "run.log")));
    }
}
