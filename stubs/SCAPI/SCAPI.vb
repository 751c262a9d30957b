' Stand-in for SCAPI: the card reader's API (a Windows DLL) and the AMI request channel to the
' population registry server (a government server); neither can be had here. Only what
' ChkInfoCard calls. The card in the reader is the card file that the setting CARD_FILE names
' (key=value lines; no file, no card). The server answers from the registry file that the setting
' REGISTRY_FILE names (a header line of reply field names, then one person a line, split by "|").
' Plain: no real cryptography, no network.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text

Public Module SCAPI

    Private Const ReaderName As String = "Stand-in Card Reader"
    Private Const DataApplet As String = "A000000054480001"
    Private Const CardApplet As String = "A000000084060002"
    ' The data applet starts with a 4-character version; the citizen id follows at offset 4.
    Private Const DataVersion As String = "0001"
    Private Const StatusNoCard As Integer = 1100
    Private Const StatusNoApplet As Integer = 1200
    Private Const UnknownNumber As String = "90001"
    Private Const KeyRefused As String = "90002"

    Private card As Dictionary(Of String, String)
    Private selectedApplet As String = ""
    Private issuedKey As String = ""

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure GetRandom
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Code() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public PID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public cid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public LkOfficeCode() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure ReplyGetRandomX
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public Returnx() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public xxx() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure Get9081
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Code() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public PID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public cid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public xxx() As Byte
        ' "255:" and the 255-character envelope.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=259)> Public yyy() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure ReplyGet9081
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public Returnx() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public XKey() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public TKey() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure GetPOP
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Reqno() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=9)> Public ReqId() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public ReqPw() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=48)> Public ReqKey() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public ReplyCode() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public ReqLevel() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)> Public ActiveField() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public ReqPID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public ReqCID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public ReqXXX() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure ReplyPOP
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Reqno() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public returnCode() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)> Public ActiveField() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public PID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public Title() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public FNAME() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public LNAME() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> Public Sex() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Dob() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public Nat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public HStat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public PStat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public DMoveIn() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> Public age() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public FPID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public MPID() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public FFName() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public MFName() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public FNat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public MNat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)> Public ChangeNat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public DChangeNat() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=11)> Public Hid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=300)> Public HDesc() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=300)> Public Reserve() As Byte
    End Structure

    ' ---- Card side ----

    Public Function ListReader(ByRef readerList As String, ByRef status As Integer) As Integer
        ' The number of readers, a separator, then the reader's name.
        readerList = "1:" & ReaderName
        status = 0
        Return 0
    End Function

    Public Function OpenReader(ByVal reader As String, ByRef status As Integer) As Integer
        card = Nothing
        selectedApplet = ""
        Dim path As String = Environment.GetEnvironmentVariable("CARD_FILE")
        If reader <> ReaderName OrElse String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            status = StatusNoCard
            Return -1
        End If
        card = New Dictionary(Of String, String)
        For Each line As String In File.ReadAllLines(path)
            Dim at As Integer = line.IndexOf("="c)
            If at > 0 Then card(line.Substring(0, at)) = line.Substring(at + 1)
        Next
        status = 0
        Return 0
    End Function

    ' Succeeds when a card is open and, if an applet is named, that applet is selected.
    Private Function Ready(ByVal applet As String, ByRef status As Integer) As Boolean
        If card Is Nothing Then
            status = StatusNoCard
        ElseIf applet <> "" AndAlso selectedApplet <> applet Then
            status = StatusNoApplet
        Else
            status = 0
        End If
        Return status = 0
    End Function

    Public Function GetCardStatus(ByRef atr As String, ByRef atrLength As Integer, ByVal maxLength As Integer,
                                  ByRef errorIndex As Integer, ByRef status As Integer) As Integer
        If Not Ready("", status) Then Return -1
        atr = ""
        atrLength = 0
        Return 0
    End Function

    ' Takes the first byte of the AID by reference, as the native call does, and reads the rest
    ' from behind it.
    Public Function SelectApplet(ByRef applet As Byte, ByVal length As Integer, ByRef status As Integer) As Integer
        If Not Ready("", status) Then Return -1
        Dim aid As New StringBuilder
        For i As Integer = 0 To length - 1
            aid.Append(Unsafe.Add(applet, i).ToString("X2"))
        Next
        If aid.ToString <> DataApplet AndAlso aid.ToString <> CardApplet Then
            status = StatusNoApplet
            Return -1
        End If
        selectedApplet = aid.ToString
        Return 0
    End Function

    Public Function ReadData(ByVal start As Integer, ByVal offset As Integer, ByVal length As Integer,
                             ByRef data As String, ByRef status As Integer) As Integer
        If Not Ready(DataApplet, status) Then Return -1
        data = Mid(DataVersion & card("Citizenid"), start + offset + 1, length).PadRight(data.Length)
        Return 0
    End Function

    Public Function GetCardInfo(ByRef chipSerial As String, ByRef serial As String, ByRef issuePlace As String,
                                ByRef issueDate As String, ByRef expireDate As String, ByRef status As Integer) As Integer
        If Not Ready(CardApplet, status) Then Return -1
        chipSerial = card("ChipSerial").PadRight(chipSerial.Length)
        Return 0
    End Function

    Public Function GetInfoADM(ByRef lockState As String, ByRef triesLeft As Integer, ByRef pinMaxLength As Integer,
                               ByRef lockInfo As String, ByRef status As Integer) As Integer
        If Not Ready(CardApplet, status) Then Return -1
        ' Tries left and the PIN length are fixed at 3 and 8 here rather than read from the card.
        ' A retry count that drops after wrong PINs never shows up.
        triesLeft = 3
        pinMaxLength = 8
        Return 0
    End Function

    ' The officer types the PIN on the reader's pad; the stand-in's pad always gives the right one.
    Public Function VerifyPIN(ByVal pinNo As Integer, ByVal mode As Integer, ByRef triesLeft As Integer,
                              ByRef status As Integer) As Integer
        If Not Ready(CardApplet, status) Then Return -1
        triesLeft = 3
        Return 0
    End Function

    ' The card answers the server's challenge; plain, the answer is the challenge itself.
    Public Function GetMatchStatus(ByVal nodeIndex As Integer, ByVal matchMethod As Integer, ByVal challenge As String,
                                   ByVal challengeLength As Integer, ByRef answer As String, ByVal maxLength As Integer,
                                   ByRef succeeded As Integer, ByRef status As Integer) As Integer
        If Not Ready(CardApplet, status) Then Return -1
        answer = Left(challenge, Math.Min(challengeLength, maxLength)).PadRight(maxLength)
        succeeded = If(challengeLength > 0, 1, 0)
        Return 0
    End Function

    ' Wraps the answer with the chip serial for the server.
    Public Function EnvelopeGMSx(ByVal envelopeType As Integer, ByVal answer As String, ByVal answerLength As Integer,
                                 ByRef envelope As String, ByVal maxLength As Integer, ByRef status As Integer) As Integer
        If Not Ready(CardApplet, status) Then Return -1
        envelope = Left(card("ChipSerial") & ":" & answer.Trim, maxLength).PadRight(maxLength)
        Return 0
    End Function

    ' ---- Server side: 9080, 9081 and 0101 ----

    Public Function AMI_REQUEST(ByVal host As String, ByRef request As GetRandom, ByVal sendLength As Integer,
                                ByRef reply As ReplyGetRandomX, ByVal replyLength As Integer, ByRef recvLength As Integer,
                                ByVal expectMsgLength As Integer, ByRef message As Integer) As Short
        ' The host, the send length and the request's fields go unused. Any host and any request
        ' get code 00000 with a fresh key, and that key replaces the last one issued.
        issuedKey = NewKey()
        reply = Fill(Of ReplyGetRandomX)(New Dictionary(Of String, String) From {{"Returnx", "00000"}, {"xxx", issuedKey}})
        Return Answered(replyLength, recvLength, message)
    End Function

    Public Function AMI_REQUEST(ByVal host As String, ByRef request As Get9081, ByVal sendLength As Integer,
                                ByRef reply As ReplyGet9081, ByVal replyLength As Integer, ByRef recvLength As Integer,
                                ByVal expectMsgLength As Integer, ByRef message As Integer) As Short
        reply = Fill(Of ReplyGet9081)(New Dictionary(Of String, String) From {{"Returnx", "00000"}, {"XKey", NewKey()}, {"TKey", NewKey()}})
        Return Answered(replyLength, recvLength, message)
    End Function

    Public Function AMI_REQUEST(ByVal host As String, ByRef request As GetPOP, ByVal sendLength As Integer,
                                ByRef reply As ReplyPOP, ByVal replyLength As Integer, ByRef recvLength As Integer,
                                ByVal expectMsgLength As Integer, ByRef message As Integer) As Short
        Dim values As Dictionary(Of String, String) = Nothing
        If Encoding.Default.GetString(request.ReqXXX).Trim <> issuedKey Then
            values = New Dictionary(Of String, String) From {{"returnCode", KeyRefused}}
        Else
            values = FindPerson(Encoding.Default.GetString(request.ReqKey).Trim)
            If values Is Nothing Then
                values = New Dictionary(Of String, String) From {{"returnCode", UnknownNumber}}
            Else
                values("returnCode") = "00000"
            End If
        End If
        values("Reqno") = Encoding.Default.GetString(request.Reqno)
        values("ActiveField") = Encoding.Default.GetString(request.ActiveField)
        reply = Fill(Of ReplyPOP)(values)
        Return Answered(replyLength, recvLength, message)
    End Function

    Private Function Answered(ByVal replyLength As Integer, ByRef recvLength As Integer, ByRef message As Integer) As Short
        recvLength = replyLength
        message = 0
        Return 0
    End Function

    Private Function NewKey() As String
        Return Guid.NewGuid().ToString("N").ToUpperInvariant()
    End Function

    ' The registry row whose PID is the asked number, by field name; Nothing if there is none.
    Private Function FindPerson(ByVal pid As String) As Dictionary(Of String, String)
        Dim path As String = Environment.GetEnvironmentVariable("REGISTRY_FILE")
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return Nothing
        Dim lines() As String = File.ReadAllLines(path)
        Dim names() As String = lines(0).Split("|"c)
        For Each line As String In lines.Skip(1)
            Dim values() As String = line.Split("|"c)
            Dim person As New Dictionary(Of String, String)
            For i As Integer = 0 To Math.Min(names.Length, values.Length) - 1
                person(names(i)) = values(i)
            Next
            If person("PID") = pid Then Return person
        Next
        Return Nothing
    End Function

    ' A reply with every field at its fixed size: the given text, padded with spaces.
    Private Function Fill(Of T As Structure)(ByVal values As Dictionary(Of String, String)) As T
        Dim reply As ValueType = New T
        For Each field As FieldInfo In GetType(T).GetFields()
            Dim bytes() As Byte = Enumerable.Repeat(CByte(32), field.GetCustomAttribute(Of MarshalAsAttribute)().SizeConst).ToArray()
            Dim text As String = ""
            If values.TryGetValue(field.Name, text) Then
                Dim given() As Byte = Encoding.Default.GetBytes(text)
                Array.Copy(given, bytes, Math.Min(given.Length, bytes.Length))
            End If
            field.SetValue(reply, bytes)
        Next
        Return CType(reply, T)
    End Function

End Module
