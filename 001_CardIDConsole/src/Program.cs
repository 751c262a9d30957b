/*
 * Runs a background tray application that answers local HTTP requests on loopback port 5050 with
 * ID card data, either read from a card reader or looked up by a given number. Main first probes
 * the port; if it is already taken it returns without showing anything, otherwise it builds the
 * tray icon and menu, starts WebSvr.StartListen on its own thread, hides the console window and
 * enters the Windows Forms message loop. The tray menu handlers share the static window handle and
 * menu items with ResizeWindow, which keeps only the opposite action enabled. WebSvr serves one
 * connection at a time: it reads the request, picks the lookup or the card read, writes a header
 * with the body's byte length and then the body.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using ThaiNationalIDCard;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using AMI4NBTCDLLs;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows.Forms;

namespace CardIDConsole
{
    class Program
    {
        // Define Hide,Maximized,Minimized and Restore Constants
        private const int HIDE = 0;
        /// <summary>
        /// These are ShowWindow command codes from the Win32 API; MAXIMIZE is declared alongside
        /// the others, while ResizeWindow passes HIDE, MINIMIZE and RESTORE.
        /// </summary>
        private const int MAXIMIZE = 3;
        private const int MINIMIZE = 6;
        private const int RESTORE = 9;

        // define window handle
        static nint windowHandle;
		// define notify icon
		static NotifyIcon notifyIcon = new NotifyIcon();
        // define menu items for notify icon
        static ToolStripMenuItem HideMenu, RestoreMenu, ExitMenu;

        // import ShowWindow function from user32
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        //Get a Handle to the shell
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern nint GetShellWindow();

        //Get a Handle to the desktop
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern nint GetDesktopWindow();

        /// <summary>
        /// The port probe must finish before anything visible is created, so a second copy exits
        /// quietly while the first one keeps serving.
        /// </summary>
        static void Main(string[] args)
        {
            TcpListener tcpl;
            // This number has to match WebSvr.port, because the probe here and the real listener
            // are separate objects that only agree by value.
            int p = 5050;
            bool chk = true;
            try
            {
                //Port not in use
                tcpl = new TcpListener(IPAddress.Loopback, p);
                tcpl.Start();
                tcpl.Stop();
            }
            catch (Exception)
            {
                //Port in use. 
                chk = false;
            }
            // When the port was busy, Main simply returns without creating the icon, the thread or
            // the message loop.
            if (chk == true)
            {
                // Each item's Click handler calls ResizeWindow or CleanExit, which both depend on
                // the static HideMenu and RestoreMenu fields being assigned here first.
                var cms = new ContextMenuStrip();
                // add the Hide Menu Item to context menus
                HideMenu = new ToolStripMenuItem("Hide");
                HideMenu.Click += new EventHandler(Hide_Click);
                // Add the Restore Window menu item
                RestoreMenu = new ToolStripMenuItem("Restore");
                RestoreMenu.Click += new EventHandler(Restore_Click);
                // Add the Exit menu item, to shutdown the application
                ExitMenu = new ToolStripMenuItem("Exit");
                ExitMenu.Click += new EventHandler(CleanExit);
                cms.Items.Add(HideMenu);
                cms.Items.Add(RestoreMenu);
                cms.Items.Add(ExitMenu);
                //define the notify icon
                notifyIcon.Icon = new System.Drawing.Icon("logo.ico");
                notifyIcon.Text = "Card ID Application";
                // Without Visible set to true, the icon and its context menu never appear, and the
                // hidden window could not be reached again.
                notifyIcon.Visible = true;
                // add the menu to the notify icon
                notifyIcon.ContextMenuStrip = cms;

                // Start webserver
                WebSvr webSvr = new WebSvr();
                // The thread is created as a foreground thread and StartListen never returns, so
                // this thread by itself keeps the process alive after the message loop ends.
                Thread thread1 = new Thread(new ThreadStart(webSvr.StartListen));
                thread1.Start();

                // Get handle for the current process( window )
                windowHandle = Process.GetCurrentProcess().MainWindowHandle;
                // hide the program as a windows service
                ResizeWindow(false);
                // Create a message loop
                Application.Run();
            }
        }
        /// <summary>
        /// Application.Exit only ends the message loop; Environment.Exit is what stops the endless
        /// listener thread and ends the process, here with exit code 1.
        /// </summary>
        static void CleanExit(object sender, EventArgs e)
        {
            // cleaup the Notify Icon Area
            notifyIcon.Visible = false;
            // exit the message loop
            Application.Exit();
            // terminate the program
            Environment.Exit(1);
        }

        static void Hide_Click(object sender, EventArgs e)
        {
            // minimize the program
            ResizeWindow(false);
        }

        static void Restore_Click(object sender, EventArgs e)
        {
            // show the program
            ResizeWindow(true);
        }
        /// <summary>
        /// With Restore true the window is restored; otherwise it is minimized and then hidden. The
        /// menu items are toggled so that only the opposite action can be clicked.
        /// </summary>
        private static void ResizeWindow(bool Restore = true)
        {
            if (Restore)
            {
                RestoreMenu.Enabled = false;
                HideMenu.Enabled = true;
                ShowWindow(windowHandle, RESTORE);
            }
            else
            {
                RestoreMenu.Enabled = true;
                HideMenu.Enabled = false;
                // Minimizing before hiding means a later RESTORE brings the window back from the
                // minimized state.
                ShowWindow(windowHandle, MINIMIZE);
                ShowWindow(windowHandle, HIDE);
            }
        }
    }

    /// <summary>
    /// Runs a minimal HTTP responder on loopback. It keeps one ThaiIDCard reader for its whole
    /// lifetime, and StartListen drives the send helpers.
    /// </summary>
    internal class WebSvr
    {
        TcpListener myListener;
        int port = 5050;
        Thread th = null;

        /// <summary>
        /// One reader instance is reused across every request; requests are handled one after
        /// another on a single thread, so calls to it never overlap.
        /// </summary>
        ThaiIDCard idcard = new ThaiIDCard();

        public WebSvr()
        {
        }

        /// <summary>
        /// Encodes the text as UTF-8 before sending, the same encoding StartListen uses to compute
        /// Content-Length, so the header and the body agree.
        /// </summary>
        public void SendToBrowser(string sData, ref Socket mySocket)
        {
            SendToBrowser(Encoding.UTF8.GetBytes(sData), ref mySocket);
        }
        /// <summary>
        /// Sends only while the socket reports Connected; failures are written to the console and
        /// swallowed, so the caller always goes on to close the socket.
        /// </summary>
        public void SendToBrowser(byte[] bSendData, ref Socket mySocket)
        {
            int numBytes = 0;

            try
            {
                if (mySocket.Connected)
                {
                    // Socket.Send returns the number of bytes sent, and errors surface as
                    // exceptions caught below.
                    if ((numBytes = mySocket.Send(bSendData, bSendData.Length, 0)) == -1)
                        Console.WriteLine("Socket Error cannot Send Packet");
                    else
                    {
                        Console.WriteLine("No. of bytes send {0}", numBytes);
                    }
                }
                else
                    Console.WriteLine("Connection Dropped....");
            }
            catch (Exception e)
            {
                Console.WriteLine("Error Occurred : {0} ", e);

            }
        }

        /// <summary>
        /// Loops forever. Each pass opens a listener, accepts one client, reads a single buffer of
        /// up to 2048 bytes and answers with a JavaScript callback, then stops the listener. Any
        /// exception in a pass is logged and the loop starts over.
        /// </summary>
        public void StartListen()
        {

            int iStartPos = 0;
            String sReq = "";
            String sDirName = "D:\\MyWebServerRoot\\";
            String sRequest, sDirectory, sPhysicalFilePath, sFormattedMessage, sResponse = "";
            sDirectory = sDirName;
            string bodyValue = "";
            while (true)
            {

                Socket mySocket = null;
                try
                {
                    // The listener is recreated and stopped on every pass, so it only accepts
                    // connections while a single request is in progress.
                    myListener = new TcpListener(IPAddress.Loopback, port);
                    myListener.Start();
                    Console.WriteLine("Web Server Running... Press ^C to Stop...");

                    //Accept a new connection
                    mySocket = myListener.AcceptSocket();
                    Console.WriteLine("Socket Type " + mySocket.SocketType);
                    if (mySocket.Connected)
                    {
                        Console.WriteLine("\nClient Connected!!\n==================\nCLient IP {0}\n", mySocket.RemoteEndPoint);


                        //make a byte array and receive data from the client 
                        Byte[] bReceive = new Byte[1024 * 2];
                        // Only one Receive call is made, so the request line and any IdCard
                        // parameter must arrive within the first 2048 bytes.
                        int i = mySocket.Receive(bReceive, bReceive.Length, 0);

                        //Convert Byte to String
                        string sBuffer = Encoding.UTF8.GetString(bReceive, 0, i);

                        // Finds the protocol token after the second space of the request line. For
                        // "GET / HTTP/1.1" the spaces are at 3 and 5, so "HTTP" is found at 6.
                        iStartPos = sBuffer.IndexOf("HTTP", sBuffer.IndexOf(' ', sBuffer.IndexOf(' ') + 1));

                        // Takes 8 characters, for example "HTTP/1.1", which SendHeader uses as the
                        // start of the status line. If no "HTTP" is found, the index is -1,
                        // Substring throws, and the outer catch ends this pass.
                        string sHttpVersion = sBuffer.Substring(iStartPos, 8);
                        StringBuilder jsBuilder = new StringBuilder();

                        string requestString = "";
                        ThaiNationalIDCard.Personal personal = null;
                        string personInfo = "";
                        string idcard_param = "";
// chkinfocard
if (sBuffer.IndexOf("IdCard") >= 0 ) {
    // Skips the six letters of "IdCard" plus one separator and takes the next 13 characters. With
    // "/?IdCard=1234567890123" this yields "1234567890123". If fewer characters remain, Substring
    // throws.
    idcard_param = sBuffer.Substring(sBuffer.IndexOf("IdCard") + 7,13);
}

requestString += "<br> IdCard:" + idcard_param;

Console.WriteLine(requestString);

if (idcard_param != ""){
    AMI4NBTCDLLs.ChkInfoCard c = new AMI4NBTCDLLs.ChkInfoCard();
    // Recovers the same value from requestString: "IdCard" sits at index 5 in "<br> IdCard:...",
    // so starting at 12 skips "IdCard:" and passes only the parameter.
    personInfo =   c.GetPID(requestString.Substring(requestString.IndexOf("IdCard") + 7));
    jsBuilder.Append(personInfo);
}else{

                          requestString += "No IdCard Parameter";


                        // Without a parameter the physical card is read; a null result means no
                        // usable read, and ErrorCode then decides which reply is sent.
                        personal = idcard.readAll(false);
                        if (personal != null)
                        {
                            jsBuilder.Append("cardidcallback([{");
                            jsBuilder.Append("    \"id\": \"" + personal.Citizenid + "\",");
                            // Years are shifted by 543. For example, a birthday of 5 March 1990
                            // becomes "05/03/2533".
                            jsBuilder.Append("    \"birthday\": \"" + string.Format("{0:dd/MM}/{1:0000}", personal.Birthday, personal.Birthday.Year + 543) + "\",");
                            jsBuilder.Append("    \"sex\": \"" + personal.Sex + "\",");
                            jsBuilder.Append("    \"thprefix\": \"" + personal.Th_Prefix + "\",");
                            jsBuilder.Append("    \"thfirstname\": \"" + personal.Th_Firstname + "\",");
                            jsBuilder.Append("    \"thlastname\": \"" + personal.Th_Lastname + "\",");
                            jsBuilder.Append("    \"enprefix\": \"" + personal.En_Prefix + "\",");
                            jsBuilder.Append("    \"enfirstname\": \"" + personal.En_Firstname + "\",");
                            jsBuilder.Append("    \"enlastname\": \"" + personal.En_Lastname + "\",");
                            jsBuilder.Append("    \"issue\": \"" + string.Format("{0:dd/MM}/{1:0000}", personal.Issue, personal.Issue.Year + 543) + "\",");
                            jsBuilder.Append("    \"expire\": \"" + string.Format("{0:dd/MM}/{1:0000}", personal.Expire, personal.Expire.Year + 543) + "\",");
                            jsBuilder.Append("    \"address\": \"" + personal.Address + "\",");
                            jsBuilder.Append("    \"houseno\": \"" + personal.addrHouseNo + "\",");
                            jsBuilder.Append("    \"villegeno\": \"" + personal.addrVillageNo + "\",");
                            jsBuilder.Append("    \"lane\": \"" + personal.addrLane + "\",");
                            jsBuilder.Append("    \"road\": \"" + personal.addrRoad + "\",");
                            jsBuilder.Append("    \"tambol\": \"" + personal.addrTambol + "\",");
                            jsBuilder.Append("    \"amphur\": \"" + personal.addrAmphur + "\",");
                            jsBuilder.Append("    \"province\": \"" + personal.addrProvince + "\",");
                            // Reads the photo separately from the text fields; getPic turns it
                            // into a JPEG data URI, or "-" if that fails.
                            jsBuilder.Append("    \"pic\": \"" + getPic(idcard.readAllPhoto()) + "\"");
                            jsBuilder.Append("}]);");
                        }
                        else
                        {
                            // Only a positive error code produces the placeholder reply with "-"
                            // in every field; otherwise the body stays empty and a zero-length 200
                            // response is sent.
                            if (idcard.ErrorCode() > 0)
                            {
                                jsBuilder.Append("cardidcallback([{");
                                jsBuilder.Append("    \"id\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"birthday\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"sex\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"thprefix\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"thfirstname\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"thlastname\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"enprefix\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"enfirstname\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"enlastname\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"issue\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"expire\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"address\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"houseno\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"villegeno\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"lane\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"road\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"tambol\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"amphur\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"province\": \"" + "-" + "\",");
                                jsBuilder.Append("    \"pic\": \"" + "-" + "\"");
                                jsBuilder.Append("}]);");
                            }
                        }
                        }

                        // The length is counted in UTF-8 bytes rather than characters, because
                        // Thai text takes several bytes per character and Content-Length must
                        // match the bytes that are sent.
                        SendHeader(sHttpVersion, "text/html; charset=UTF-8;", Encoding.UTF8.GetBytes(jsBuilder.ToString()).Length, " 200 OK", ref mySocket);
                        SendToBrowser(jsBuilder.ToString(), ref mySocket);
                        mySocket.Close();
                    }
                    // Stopping here frees the port before the next pass creates a new listener on
                    // it.
                    myListener.Stop();
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                    // The socket may still be null if the failure happened before a client was
                    // accepted.
                    mySocket?.Close();
                    myListener.Stop();
                }
            }
        }

        /// <summary>
        /// Copies the card photo into a new Bitmap, encodes it as JPEG and returns a data URI. Any
        /// failure, including a missing photo, returns "-" to match the placeholder replies.
        /// </summary>
        private string getPic(Personal personal)
        {
            try
            {
                using (Bitmap bmp1 = new Bitmap(personal.PhotoBitmap))
                {
                    using (MemoryStream ms = new MemoryStream())
                    {
                        bmp1.Save(ms, ImageFormat.Jpeg);
                        return "data:image/jpeg;base64," + Convert.ToBase64String(ms.ToArray()); // Get Base64
                    }
                }
            }
            catch (Exception e)
            {
                return "-";
            }
        }
        /// <summary>
        /// Writes the status line and headers, ending with a blank line, as one UTF-8 buffer, so
        /// the body sent afterwards begins straight after the header block.
        /// </summary>
        public void SendHeader(string sHttpVersion, string sMIMEHeader, int iTotBytes, string sStatusCode, ref Socket mySocket)
        {
            string sBuffer = "";

            // if Mime type is not provided set default to text/html
            if (sMIMEHeader.Length == 0)
            {
                sMIMEHeader = "text/html; charset=UTF-8;";  // Default Mime Type is text/html
            }

            // The status code is expected to begin with a space: "HTTP/1.1" + " 200 OK" gives
            // "HTTP/1.1 200 OK".
            sBuffer = sBuffer + sHttpVersion + sStatusCode + "\r\n";
            sBuffer = sBuffer + "Server: websvr-host.example\r\n";
            sBuffer = sBuffer + "Content-Type: " + sMIMEHeader + "\r\n";
            sBuffer = sBuffer + "Accept-Ranges: bytes\r\n";
            // The double CRLF ends the header block and is required before the body.
            sBuffer = sBuffer + "Content-Length: " + iTotBytes + "\r\n\r\n";
            Byte[] bSendData = Encoding.UTF8.GetBytes(sBuffer);
            SendToBrowser(bSendData, ref mySocket);
            Console.WriteLine("Total Bytes : " + iTotBytes.ToString());
            Console.WriteLine("Header Detail:\r\n " + sBuffer);
        }

        /// <summary>
        /// Takes a "dd/MM/yyyy" string and adds 543 to the year, so "05/03/1990" gives
        /// "05/03/2533". Null, empty or malformed input returns an empty string.
        /// </summary>
        public string ConvertToDateTH(string dt)
        {
            try
            {
                if (dt != null && dt != "")
                {
                    string[] d = dt.Split('/');
                    // DateTime takes the parts as year, month, day, so d[2], d[1] and d[0] are
                    // used in reverse order. Fewer than three parts, non-numbers or an invalid
                    // date throw and are caught below.
                    DateTime dTH = new DateTime((Int32.Parse(d[2]) +543), Int32.Parse(d[1]), Int32.Parse(d[0]));

                    return string.Format("{0:dd/MM/yyyy}", dTH);
                }



            }
            catch (Exception ex)
            {
                    //ignore
            }
            // Reached for null or empty input and after any parse failure.
            return "";
        }
    }
}
