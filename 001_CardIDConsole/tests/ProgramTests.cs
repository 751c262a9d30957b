/*
 * Runs the console program once as a child process for all tests, giving it its own card and
 * registry files through environment variables, and queries it over HTTP on port 5050.
 * RunningProgram writes both files, starts the process and polls until a request answers. Its
 * Dispose kills the process and deletes the folder. The tests share that one process, so a test
 * that changes the card file must put it back before it ends.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace CardIDConsole.Tests
{
    // Starts the built CardIDConsole.exe under Mono as the README does, with the stand-ins
    // pointed at a card file and a registry file of the test's own.
    public class RunningProgram : IDisposable
    {
        /// <summary>
        /// A new GUID per fixture keeps each run's files apart from other runs in the temp folder.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "cardid-" + Guid.NewGuid().ToString("N"));
        public string CardFile => Path.Combine(Folder, "card.txt");
        public readonly Process Program;

        public RunningProgram()
        {
            Directory.CreateDirectory(Folder);
            PutCard();
            File.WriteAllText(Path.Combine(Folder, "registry.txt"),
                "PID|Title|FNAME|LNAME|Sex|Dob\n3100500123456|นางสาว|มาลี|ดีงาม|หญิง|25300722\n");
            Program = Start();
            // Polls up to 60 times, 500 ms apart, so the program gets about 30 seconds to start
            // listening. A refused connection surfaces as WebException.
            for (int i = 0; i < 60; i++)
            {
                try { Get("/?IdCard=1234567890121"); return; }
                catch (WebException) { Thread.Sleep(500); }
            }
            throw new TimeoutException("CardIDConsole does not answer on port 5050");
        }

        public void PutCard()
        {
            File.WriteAllText(CardFile, "Citizenid=1101700203451\nBirthday=1985-03-14\nTh_Firstname=ทดสอบ\n" +
                "En_Lastname=Rakchat\nIssue=2020-06-01\nExpire=2029-03-13\naddrAmphur=อำเภอเมือง\n" +
                "addrProvince=จังหวัดนนทบุรี\nChipSerial=0A1B2C3D4E5F6071\n", Encoding.UTF8);
            // The card reader takes the .jpg beside the card file as the photo, so a blank 4x4
            // image is enough to make the "pic" field non-empty.
            using (var photo = new Bitmap(4, 4))
                photo.Save(Path.ChangeExtension(CardFile, ".jpg"), ImageFormat.Jpeg);
        }

        public Process Start()
        {
            // TrimEnd keeps a trailing separator from leaving Name empty. For tests run from
            // root/tests/bin/Debug/net472, the working directory becomes
            // root/src/bin/Debug/net472.
            var testDir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\'));
            var start = new ProcessStartInfo("mono", "CardIDConsole.exe")
            {
                WorkingDirectory = Path.Combine(testDir.Parent.Parent.Parent.Parent.FullName, "src", "bin", testDir.Parent.Name, testDir.Name),
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables["CARD_FILE"] = CardFile;
            start.EnvironmentVariables["REGISTRY_FILE"] = Path.Combine(Folder, "registry.txt");
            var process = Process.Start(start);
            // The output is read and discarded so the child never blocks on a full pipe.
            process.OutputDataReceived += (sender, line) => { };
            process.BeginOutputReadLine();
            return process;
        }

        public string Get(string path)
        {
            // Proxy is null so requests to localhost go straight to the program.
            using (var client = new WebClient { Proxy = null })
                return Encoding.UTF8.GetString(client.DownloadData("http://localhost:5050" + path));
        }

        public void Dispose()
        {
            // Kill and WaitForExit come before the delete, so the process no longer reads files in
            // the folder.
            Program.Kill();
            Program.WaitForExit();
            Directory.Delete(Folder, true);
        }
    }

    // One class, so that no two tests use port 5050 at the same time.
    public class ProgramTests : IClassFixture<RunningProgram>
    {
        private readonly RunningProgram program;

        public ProgramTests(RunningProgram program)
        {
            this.program = program;
        }

        [Fact]
        public void StartAnswersOnThePortAndASecondStartEndsAtOnce()
        {
            string answer = program.Get("/?IdCard=1234567890121");
            Assert.StartsWith("cardidcallback([{", answer);
            Assert.Contains("\"PID\": \"1234567890121\"", answer);
            // Every non-loopback IPv4 address must refuse the connection, which shows the program
            // listens on loopback only.
            foreach (var address in NetworkInterface.GetAllNetworkInterfaces()
                .SelectMany(card => card.GetIPProperties().UnicastAddresses).Select(unicast => unicast.Address)
                .Where(address => address.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(address)))
                using (var client = new TcpClient())
                    Assert.Throws<SocketException>(() => client.Connect(address, 5050));

            // The second instance must exit within 15 seconds while the first keeps answering.
            using (var second = program.Start())
                Assert.True(second.WaitForExit(15000), "a second start keeps running");
            Assert.False(program.Program.HasExited);
        }

        [Fact]
        public void ReadsTheCardInTheReaderAndDashesWithoutOne()
        {
            string answer = program.Get("/");
            Assert.Contains("\"id\": \"1101700203451\"", answer);
            // Card dates come out as dd/MM with the Buddhist-era year: 1985 + 543 = 2528.
            Assert.Contains("\"birthday\": \"14/03/2528\"", answer);
            Assert.Contains("\"issue\": \"01/06/2563\"", answer);
            Assert.Contains("\"expire\": \"13/03/2572\"", answer);
            Assert.Contains("\"thfirstname\": \"ทดสอบ\"", answer);
            Assert.Contains("\"enlastname\": \"Rakchat\"", answer);
            Assert.Contains("\"amphur\": \"อำเภอเมือง\"", answer);
            Assert.Contains("\"province\": \"จังหวัดนนทบุรี\"", answer);
            Assert.Contains("\"pic\": \"data:image/", answer);

            // Deleting the card file empties the reader. The finally block restores it for the
            // other tests sharing this process.
            File.Delete(program.CardFile);
            try
            {
                answer = program.Get("/");
                Assert.Contains("\"id\": \"-\"", answer);
                Assert.Contains("\"pic\": \"-\"", answer);
            }
            finally
            {
                program.PutCard();
            }
        }

        [Fact]
        public void LooksAPersonUpInTheRegistry()
        {
            string answer = program.Get("/?IdCard=3100500123456");
            Assert.Contains("\"returnCode\": \"00000\"", answer);
            Assert.Contains("\"PID\": \"3100500123456\"", answer);
            Assert.Contains("\"FNAME\": \"มาลี\"", answer);
            // The registry holds 25300722, already a Buddhist-era year, so it is only reordered to
            // 22/07/2530.
            Assert.Contains("\"Dob\": \"22/07/2530\"", answer);
        }
    }
}
