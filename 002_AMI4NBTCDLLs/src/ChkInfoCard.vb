' Reads a PID and a CID from a smart card through SCAPI, sends them to a server in three
' AMI_REQUEST calls (9080, 9081, 0101), and returns the 0101 reply as a JavaScript callback
' string. GetPID is the only public entry and runs the private steps in a fixed order. The steps
' pass data to each other only through instance fields, so each step depends on fields that an
' earlier step set. Any exception raised in any step ends in Send_0101_ERROR, which reports
' txtReturnValue, the last code a step recorded. The My.Resources module gives lazy access to the
' assembly's resources.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class ChkInfoCard

    ''' <summary>
    ''' Receives the reader list from SCAPI.ListReader; it is filled with spaces before the call so
    ''' the native side has a buffer to write into.
    ''' </summary>
    Private list_Reader As String
    ''' <summary>
    ''' Status and return code start at sentinels (-99, 99) and are reset before native calls, so an
    ''' old result is never read as a new one.
    ''' </summary>
    Private status As Integer = -99
    Private returnCode As Integer = 99
    ''' <summary>
    ''' Short result of AMI_REQUEST; nonzero means the request itself failed and the message code
    ''' holds the reason.
    ''' </summary>
    Private ReturnValue As Short = 99

    Private TxtBoxCardReader As String
    ''' <summary>
    ''' Appended to by every step and never cleared by GetPID, so on a reused instance it keeps
    ''' growing across calls.
    ''' </summary>
    Private TxtBoxOutput As String

    Private TxtBoxPID As String
    Private TxtBoxCID As String
    Private TxtBoxLKOfficeCode As String
    Private TxtBoxKEY As String
    Private TxtBoxGetMatch As String
    Private TxtBoxEnvelope As String
    Private TxtBoxXKey As String
    Private TxtBoxTKey As String
    Private TxtBoxPIDex As String

    Private txtPIDno As String
    Private txtPIDdata As String

    ''' <summary>
    ''' Code placed in the error callback's returnCode. It is "-" unless a step stored a reader
    ''' status, a request message code or a server return code before the failure.
    ''' </summary>
    Private txtReturnValue As String

    ''' <summary>
    ''' Returns a "cardidcallback([{...}]);" string on success, on the test PID, or on any
    ''' exception. Because every step runs inside the Try, a step that leaves a field unset only
    ''' fails when a later step trims that field, and the Catch then builds the error callback.
    ''' </summary>
    Public Function GetPID(iPIDNo As String) As String
        Try
            txtPIDno = iPIDNo
            txtPIDdata = ""
            ' The card's and the server's answers of a previous call are not sent again.
            TxtBoxPID = Nothing
            TxtBoxCID = Nothing
            TxtBoxKEY = Nothing
            TxtBoxEnvelope = Nothing
            txtReturnValue = "-"

            ' This exact PID skips the reader and the server and returns a fixed payload.
            If txtPIDno = "1234567890121" Then
                Send_0101_TEST()
            Else
                TxtBoxPIDex = txtPIDno
                ' The order matters. 9080 needs the PID and CID read from the card. The PIN step
                ' converts the KEY from 9080. 9081 sends that KEY with the PIN step's TxtBoxEnvelope.
                ' 0101 sends the PID, CID and KEY again.
                Get_CardReader()
                Get_CardID()
                Send_9080()
                Get_PinCode()
                Send_9081()
                Send_0101()
            End If

            ' The log entry is written for the test path, the success path and the server-error
            ' path, because each of them has filled txtPIDdata by this point.
            Call Save_Log("OutputData/ " & txtPIDdata)

        Catch ex As Exception
            Call Save_Log("Error/ " & ex.ToString)
            ' Send_0101_ERROR overwrites txtPIDdata even when Send_0101 had already built it, so a
            ' failure late in Send_0101, such as a short Dob, still returns the error shape.
            Send_0101_ERROR()
        Finally
        End Try
        Return txtPIDdata
    End Function

    ''' <summary>
    ''' Picks the reader name that Get_CardID opens.
    ''' </summary>
    Private Sub Get_CardReader()

        Call Save_Log("Get_CardReader")

        list_Reader = Space(1000)

        ' A result of -2 is stored as the error code. Other nonzero results are not stored here,
        ' and the later steps fail on their own.
        returnCode = SCAPI.ListReader(list_Reader, status)

        If returnCode = -2 Then
            txtReturnValue = returnCode.ToString
        End If
        ' Trim removes the unused buffer padding. Substring(2) then drops the first two characters
        ' of the list. If fewer than two characters remain, Substring throws and GetPID returns
        ' the error callback.
        list_Reader = list_Reader.Trim
        TxtBoxCardReader = list_Reader.Substring(2)
        Call Save_Log("CardReader/ " & TxtBoxCardReader)

    End Sub

    ''' <summary>
    ''' Opens the reader and reads the PID from one applet and the CID from another. Both values
    ''' keep the padding of their fixed buffers, and the senders trim it later.
    ''' </summary>
    Private Sub Get_CardID()

        Call Save_Log("Get_CardID")

        returnCode = 99
        status = -99

        ' A nonzero open result skips every read, so TxtBoxPID and TxtBoxCID remain Nothing from
        ' GetPID's reset.
        returnCode = SCAPI.OpenReader(TxtBoxCardReader, status)
        If returnCode = 0 Then
            returnCode = 99
            status = -99
            Dim artString As String = Space(100)
            Dim Len_info As Integer = 0
            Dim maxlen As Integer = 100
            Dim err_idx As Integer = -999
            ' maxlen matches the 100-character buffer. The result is only logged and does not
            ' change the flow.
            returnCode = SCAPI.GetCardStatus(artString, Len_info, maxlen, err_idx, status)

            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[" & returnCode.ToString & "] " & status.ToString
            Call Save_Log("Output/ " & TxtBoxOutput)
            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[ART] " & artString.Trim
            Call Save_Log("Output/ " & TxtBoxOutput)
            returnCode = 99
            status = -99

            'Select Data Application
            Dim applet(64) As Byte
            Dim app_len As Integer
            Dim hex As Utilities = New Utilities
            ' Str2Bin writes the bytes of the hex text into applet and their count into app_len.
            ' The call passes applet(0), the first element of the 65-byte buffer, with that count.
            hex.Str2Bin("A000000054480001", applet, app_len)
            returnCode = SCAPI.SelectApplet(applet(0), app_len, status)

            'ReadData
            If returnCode = 0 Then
                ' The PID is read only after the first select succeeds. Otherwise both PID and CID
                ' stay Nothing.
                returnCode = 99
                status = -99
                Dim start_offset As Integer = 0
                Dim read_offset As Integer = 4
                Dim read_length As Integer = 13
                Dim Output_Data As String = Space(15)
                ' Reads 13 characters at offset 4 into a 15-character buffer. The read's return
                ' code is not checked, so TxtBoxPID takes whatever the buffer then holds.
                returnCode = SCAPI.ReadData(start_offset, read_offset, read_length, Output_Data, status)

                TxtBoxPID = Output_Data
                Call Save_Log("PID/ " & TxtBoxPID)

                'Select Data Application
                Dim serialStr As String
                ' The same applet buffer is overwritten with the second applet's bytes. This
                ' select's result is not checked before GetCardInfo.
                hex.Str2Bin("A000000084060002", applet, app_len)
                returnCode = SCAPI.SelectApplet(applet(0), app_len, status)

                'GetinfoCard
                Dim snStr As String
                Dim expireDate As String
                Dim issueDate As String
                Dim issuePlace As String
                snStr = Space(16)
                expireDate = Space(20)
                issueDate = Space(20)
                issuePlace = Space(20)
                serialStr = Space(20)
                ' Each output argument is a space-filled buffer sized for its field. Only snStr is
                ' used afterwards, as the CID.
                returnCode = SCAPI.GetCardInfo(snStr, serialStr, issuePlace, issueDate, expireDate, status)

                TxtBoxCID = snStr
                Call Save_Log("CID/ " & TxtBoxCID)

            End If
        Else
            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[" & returnCode.ToString & "] " & status.ToString
            ' The status is stored for the page. TxtBoxPID and TxtBoxCID stay unset, so Send_9080
            ' throws on Trim and GetPID returns the error callback with this status.
            txtReturnValue = status.ToString
            Call Save_Log("Output/ " & TxtBoxOutput)
        End If

    End Sub

    ''' <summary>
    ''' Sends the card's PID and CID as request 9080. It sets TxtBoxKEY only when the request
    ''' succeeds and the server's return field is "00000".
    ''' </summary>
    Private Sub Send_9080()

        Call Save_Log("Send_9080")

        Dim regRequestDetail As SCAPI.GetRandom = New SCAPI.GetRandom
        Dim regReplyDetail As SCAPI.ReplyGetRandomX = New SCAPI.ReplyGetRandomX

        Dim sendLength As Integer
        Dim replyLength As Integer
        Dim recvLength As Integer
        Dim expectMsgLength As Integer
        Dim message As Integer

        ' Upper bound passed to AMI_REQUEST for the expected reply message.
        expectMsgLength = 1000
        regRequestDetail.Code = Encoding.Default.GetBytes("9080")
        regRequestDetail.PID = Encoding.Default.GetBytes(TxtBoxPID.Trim)
        regRequestDetail.cid = Encoding.Default.GetBytes(TxtBoxCID.Trim)
        ' The office code is always five spaces in the request.
        regRequestDetail.LkOfficeCode = Encoding.Default.GetBytes("     ")
        Call Save_Log("LKOfficeCode/ " & TxtBoxLKOfficeCode)

        ' Marshal.SizeOf gives the unmanaged size of each structure. Those sizes are the send
        ' length and the reply buffer lengths passed to the request.
        sendLength = Marshal.SizeOf(regRequestDetail)
        replyLength = Marshal.SizeOf(regReplyDetail)
        recvLength = Marshal.SizeOf(regReplyDetail)
        ReturnValue = SCAPI.AMI_REQUEST("", regRequestDetail, sendLength, _
           regReplyDetail, replyLength, recvLength, expectMsgLength, message)

        ' On a failed request the message code becomes the error code. TxtBoxKEY stays Nothing, so
        ' Send_9081 throws when it trims the KEY.
        If ReturnValue <> 0 Then
            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[" & message.ToString & "]"
            txtReturnValue = message.ToString
            Call Save_Log("Output/ " & TxtBoxOutput)
        Else
            Dim IReturnValue As String = Encoding.Default.GetString(regReplyDetail.Returnx)
            ' The comparison uses the decoded bytes without Trim, so only exactly "00000" counts
            ' as success. Any other value is stored as the error code.
            If IReturnValue <> "00000" Then

                TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & System.Environment.NewLine & "[" & IReturnValue & "]"
                txtReturnValue = IReturnValue

                Call Save_Log("Output/ " & TxtBoxOutput)
            Else
                TxtBoxKEY = Encoding.Default.GetString(regReplyDetail.xxx)

                Call Save_Log("KEY/ " & TxtBoxKEY)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks that the card has a PIN function and verifies the PIN. It then turns TxtBoxKEY into
    ''' match data on the card and wraps that data in an envelope for Send_9081. No failure here
    ''' throws, and each one only adds a line to TxtBoxOutput.
    ''' </summary>
    Private Sub Get_PinCode()

        Dim applet(64) As Byte, app_len As Integer
        Dim maxlen As Integer
        Dim return_code As Integer

        Dim SetLockADM As String
        Dim GetFreeADM As Integer
        Dim GetLockADM As String

        Dim hex As Utilities = New Utilities

        Call Save_Log("Get_PinCode")

        ' The second applet is selected again so that this step does not depend on which applet
        ' Get_CardID left selected.
        hex.Str2Bin("A000000084060002", applet, app_len)
        returnCode = SCAPI.SelectApplet(applet(0), app_len, status)

        SetLockADM = Space(5)
        GetFreeADM = 0
        GetLockADM = Space(33)
        maxlen = 0
        ' maxlen starts at 0 and is written by GetInfoADM. If it is still 0 afterwards, the card
        ' is treated as having no PIN function.
        returnCode = SCAPI.GetInfoADM(SetLockADM, GetFreeADM, maxlen, GetLockADM, status)


        If maxlen = 0 Then
            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "Cannot PIN Function"
            Call Save_Log("Output/ " & TxtBoxOutput)

        Else
            'ตรวจสอบ PIN ในบัตร
            returnCode = SCAPI.VerifyPIN(1, 0, return_code, status)
            ' On a failed verification only status 1001 adds a line, with return_code as the count
            ' in that line. Any other status returns silently.
            If returnCode <> 0 Then
                If status = 1001 Then
                    TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "PIN Incorrect try = " & return_code.ToString
                    Call Save_Log("Output/ " & TxtBoxOutput)
                End If
            Else

                '--AMI--
                Dim matchMethod As Integer = 0
                Dim tempNodeIndex As Integer = 1

                ' TxtBoxKEY as Bin2Str returns it for the length argument 32. str_len passes the
                ' length of that text to GetMatchStatus.
                Dim keyHex As String = hex.Bin2Str(TxtBoxKEY, 32)
                Dim str_len As Integer = keyHex.Length
                Dim tempOption As String = Space(64)
                Dim maximumLength As Integer = 64
                Dim succOption As Integer = 0


                ' The node index is 1 and the match method 0. The result comes back in the
                ' 64-character tempOption, and succOption reports whether it matched.
                returnCode = SCAPI.GetMatchStatus(tempNodeIndex, matchMethod, keyHex, str_len, tempOption, maximumLength, succOption, status)
                If returnCode <> 0 Then
                    TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "Get Match Status Error " & status.ToString
                    Call Save_Log("Output/ " & TxtBoxOutput)
                Else
                    ' Only succOption = 1 counts as a match.
                    If succOption <> 1 Then
                        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "Match Status not match " & succOption.ToString
                        Call Save_Log("Output/ " & TxtBoxOutput)
                    Else
                        ' TxtBoxEnvelope is only set when GetMatchStatus and EnvelopeGMSx both succeed.
                        ' The failure branches here only log and do not throw. Send_9081 then trims
                        ' Nothing and the chain ends in the error callback.
                        TxtBoxGetMatch = tempOption
                        Call Save_Log("GetMatch/ " & TxtBoxGetMatch)

                        Dim tempMaxOptionLen1 As Integer = 255
                        Dim tempOption1 As String = Space(255)
                        Dim env_len As Integer = 1

                        ' The match data in tempOption, at its 64-character buffer length, is the
                        ' input. The envelope comes back in the 255-character tempOption1, and
                        ' that padded buffer becomes TxtBoxEnvelope.
                        returnCode = SCAPI.EnvelopeGMSx(env_len, tempOption, maximumLength, tempOption1, tempMaxOptionLen1, status)

                        If returnCode <> 0 Then
                            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "Envelop not work"
                            Call Save_Log("Output/ " & TxtBoxOutput)
                        Else
                            TxtBoxEnvelope = tempOption1
                            Call Save_Log("EnvelopGMXs/ " & TxtBoxEnvelope)

                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends request 9081 with the PID, CID, KEY and envelope. Its outcome only adds to
    ''' TxtBoxOutput and, on a failed request, to txtReturnValue. GetPID runs Send_0101 next in
    ''' either case.
    ''' </summary>
    Private Sub Send_9081()

        Call Save_Log("Send_9081")

        Dim regRequestDetail As SCAPI.Get9081 = New SCAPI.Get9081
        Dim regReplyDetail As SCAPI.ReplyGet9081 = New SCAPI.ReplyGet9081

        Dim sendLength As Integer
        Dim replyLength As Integer
        Dim recvLength As Integer
        Dim message As Integer
        Dim expectMsgLength As Integer

        ' Upper bound passed to AMI_REQUEST for the expected reply message, the same as for 9080.
        expectMsgLength = 1000
        regRequestDetail.Code = Encoding.Default.GetBytes("9081")
        regRequestDetail.PID = Encoding.Default.GetBytes(TxtBoxPID.Trim)
        regRequestDetail.cid = Encoding.Default.GetBytes(TxtBoxCID.Trim)

        ' TxtBoxKEY is only set when the 9080 reply returns "00000". It is otherwise Nothing,
        ' Trim throws, and GetPID returns the error callback.
        regRequestDetail.xxx = Encoding.Default.GetBytes(TxtBoxKEY.Trim)
        ' The prefix counts the trimmed text, but the untrimmed text follows it. If TxtBoxEnvelope is
        ' "ABC" followed by spaces, this sends "3:ABC" followed by the same spaces.
        regRequestDetail.yyy = Encoding.Default.GetBytes(TxtBoxEnvelope.Trim.Length.ToString & ":" & TxtBoxEnvelope)

        ' The sizes come from the 9081 structures, which differ from the 9080 ones.
        sendLength = Marshal.SizeOf(regRequestDetail)
        replyLength = Marshal.SizeOf(regReplyDetail)
        recvLength = Marshal.SizeOf(regReplyDetail)
        ReturnValue = SCAPI.AMI_REQUEST("", regRequestDetail, sendLength, _
           regReplyDetail, replyLength, recvLength, expectMsgLength, message)

        ' Only a failed request stores an error code. A server return other than "00000" is logged
        ' but leaves txtReturnValue unchanged.
        If ReturnValue <> 0 Then

            TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[" & message.ToString & "]"
            txtReturnValue = CStr(message)
            Call Save_Log("Output/ " & TxtBoxOutput)

        Else
            Dim IReturnValue As String = Encoding.Default.GetString(regReplyDetail.Returnx)
            ' XKey and TKey are decoded and logged before the return field is checked. Neither is
            ' used by any later step.
            TxtBoxXKey = Encoding.Default.GetString(regReplyDetail.XKey)
            Call Save_Log("XKey/ " & TxtBoxXKey)
            TxtBoxTKey = Encoding.Default.GetString(regReplyDetail.TKey)
            Call Save_Log(TxtBoxTKey)

            If IReturnValue <> "00000" Then

                TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "[" & IReturnValue & "]"
                Call Save_Log("Output/ " & TxtBoxOutput)

            Else
                TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine & "Authorize Success"

                Call Save_Log("Output/ " & TxtBoxOutput)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends request 0101 with the caller's PID and the card and 9080 values. It builds the success
    ''' callback from the reply fields when the reply's returnCode is "00000", and the error
    ''' callback otherwise.
    ''' </summary>
    Private Sub Send_0101()

        Call Save_Log("Send_0101")

        Dim regRequestDetail As SCAPI.GetPOP = New SCAPI.GetPOP
        Dim regReplyDetail As SCAPI.ReplyPOP = New SCAPI.ReplyPOP

        Dim sendLength As Integer
        Dim replyLength As Integer
        Dim recvLength As Integer
        Dim message As Integer = -99
        Dim ActiveField As String
        Dim returnCode1 As Short
        returnCode1 = 99

        ' The reply sizes come from the ReplyPOP structure and are set before the request
        ' structure is filled.
        replyLength = Marshal.SizeOf(regReplyDetail)
        recvLength = Marshal.SizeOf(regReplyDetail)

        regRequestDetail.Reqno = Encoding.Default.GetBytes("0101")
        ' The ID and password fields are sent as 9 and 4 spaces.
        regRequestDetail.ReqId = Encoding.Default.GetBytes(New String(" "c, 9))
        regRequestDetail.ReqPw = Encoding.Default.GetBytes(New String(" "c, 4))

        Dim txtPIDexTemp As String = TxtBoxPIDex.Trim
        Call Save_Log("PIDex/ " & TxtBoxPIDex)
        ' The caller's PID is trimmed and padded to 48 characters. For example, 13 characters get
        ' 35 spaces. Input longer than 48 gives a negative count, New String throws, and GetPID
        ' returns the error callback.
        txtPIDexTemp = txtPIDexTemp & New String(" "c, 48 - txtPIDexTemp.Length)
        regRequestDetail.ReqKey = Encoding.Default.GetBytes(txtPIDexTemp)

        regRequestDetail.ReplyCode = Encoding.Default.GetBytes("0")
        regRequestDetail.ReqLevel = Encoding.Default.GetBytes("1")
        ' Sixty-one "1" characters fill the active field flags.
        ActiveField = New String("1"c, 61)
        regRequestDetail.ActiveField = Encoding.Default.GetBytes(ActiveField)
        regRequestDetail.ReqPID = Encoding.Default.GetBytes(TxtBoxPID.Trim)
        regRequestDetail.ReqCID = Encoding.Default.GetBytes(TxtBoxCID.Trim)
        ' TxtBoxKEY is trimmed again here. Reaching this line requires the PID, CID and KEY all
        ' set, because Send_9081 trims the same fields first.
        regRequestDetail.ReqXXX = Encoding.Default.GetBytes(TxtBoxKEY.Trim)


        sendLength = Marshal.SizeOf(regRequestDetail)
        Dim expectedMsgLength As Integer = 50
        ' The request's Short result is not checked. The reply fields are read whatever it
        ' returns.
        returnCode1 = SCAPI.AMI_REQUEST("", regRequestDetail, sendLength, regReplyDetail, replyLength, recvLength, expectedMsgLength, message)

        ' Each reply field is decoded, trimmed and appended to TxtBoxOutput with its label, then
        ' logged.
        TxtBoxOutput = TxtBoxOutput & "Reqno " & Encoding.Default.GetString(regReplyDetail.Reqno).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "returnCode " & Encoding.Default.GetString(regReplyDetail.returnCode).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        ' The reply's returnCode becomes the error code, so a server rejection reaches the error
        ' callback with the server's code.
        txtReturnValue = Encoding.Default.GetString(regReplyDetail.returnCode).Trim

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "ActiveField " & Encoding.Default.GetString(regReplyDetail.ActiveField).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "PID " & Encoding.Default.GetString(regReplyDetail.PID).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Title " & Encoding.Default.GetString(regReplyDetail.Title).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "FNAME " & Encoding.Default.GetString(regReplyDetail.FNAME).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "LNAME " & Encoding.Default.GetString(regReplyDetail.LNAME).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Sex " & Encoding.Default.GetString(regReplyDetail.Sex).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Dob " & Encoding.Default.GetString(regReplyDetail.Dob).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Nat " & Encoding.Default.GetString(regReplyDetail.Nat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "HStat " & Encoding.Default.GetString(regReplyDetail.HStat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "PStat " & Encoding.Default.GetString(regReplyDetail.PStat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "DMoveIn " & Encoding.Default.GetString(regReplyDetail.DMoveIn).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "age " & Encoding.Default.GetString(regReplyDetail.age).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "FPID " & Encoding.Default.GetString(regReplyDetail.FPID).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "MPID " & Encoding.Default.GetString(regReplyDetail.MPID).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "FFName " & Encoding.Default.GetString(regReplyDetail.FFName).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "MFName " & Encoding.Default.GetString(regReplyDetail.MFName).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "FNat " & Encoding.Default.GetString(regReplyDetail.FNat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "MNat " & Encoding.Default.GetString(regReplyDetail.MNat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "ChangeNat " & Encoding.Default.GetString(regReplyDetail.ChangeNat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "DChangeNat " & Encoding.Default.GetString(regReplyDetail.DChangeNat).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Hid " & Encoding.Default.GetString(regReplyDetail.Hid).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "HDesc " & Encoding.Default.GetString(regReplyDetail.HDesc).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine
        TxtBoxOutput = TxtBoxOutput & "Reserve " & Encoding.Default.GetString(regReplyDetail.Reserve).Trim
        Call Save_Log("Output/ " & TxtBoxOutput)

        TxtBoxOutput = TxtBoxOutput & System.Environment.NewLine

        Dim HReturnValue As String = Encoding.Default.GetString(regReplyDetail.returnCode).Trim

        ' Trim is applied here, unlike in the 9080 check, so padding around "00000" is accepted.
        If HReturnValue = "00000" Then
            txtPIDdata = ""
            ' The payload is a JSONP call with an array of one object. Every value is a quoted
            ' string, and the fields follow the reply's field order.
            txtPIDdata = "cardidcallback([{"
            txtPIDdata = txtPIDdata & """Reqno"": """ & Encoding.Default.GetString(regReplyDetail.Reqno).Trim & """, "
            txtPIDdata = txtPIDdata & """returnCode"": """ & Encoding.Default.GetString(regReplyDetail.returnCode).Trim & """, "
            txtPIDdata = txtPIDdata & """ActiveField"": """ & Encoding.Default.GetString(regReplyDetail.ActiveField).Trim & """, "
            txtPIDdata = txtPIDdata & """PID"": """ & Encoding.Default.GetString(regReplyDetail.PID).Trim & """, "
            txtPIDdata = txtPIDdata & """Title"": """ & Encoding.Default.GetString(regReplyDetail.Title).Trim & """, "
            txtPIDdata = txtPIDdata & """FNAME"": """ & Encoding.Default.GetString(regReplyDetail.FNAME).Trim & """, "
            txtPIDdata = txtPIDdata & """LNAME"": """ & Encoding.Default.GetString(regReplyDetail.LNAME).Trim & """, "
            txtPIDdata = txtPIDdata & """Sex"": """ & Encoding.Default.GetString(regReplyDetail.Sex).Trim & """, "

            Dim Dob As String
            ' Dob is read as YYYYMMDD and rewritten as DD/MM/YYYY. For example, "12345678" becomes
            ' "78/56/1234". A value shorter than 8 characters makes Substring throw, and GetPID
            ' then returns the error callback.
            Dob = Encoding.Default.GetString(regReplyDetail.Dob).Trim
            Dim sYear As String = Dob.Substring(0, 4)
            Dim sMonth As String = Dob.Substring(4, 2)
            Dim sDay As String = Dob.Substring(6, 2)
            Dob = sDay & "/" & sMonth & "/" & sYear

            txtPIDdata = txtPIDdata & """Dob"": """ & Dob & """, "
            txtPIDdata = txtPIDdata & """Nat"": """ & Encoding.Default.GetString(regReplyDetail.Nat).Trim & """, "
            txtPIDdata = txtPIDdata & """HStat"": """ & Encoding.Default.GetString(regReplyDetail.HStat).Trim & """, "
            txtPIDdata = txtPIDdata & """PStat"": """ & Encoding.Default.GetString(regReplyDetail.PStat).Trim & """, "
            txtPIDdata = txtPIDdata & """DMoveIn"": """ & Encoding.Default.GetString(regReplyDetail.DMoveIn).Trim & """, "
            txtPIDdata = txtPIDdata & """age"": """ & Encoding.Default.GetString(regReplyDetail.age).Trim & """, "
            txtPIDdata = txtPIDdata & """FPID"": """ & Encoding.Default.GetString(regReplyDetail.FPID).Trim & """, "
            txtPIDdata = txtPIDdata & """MPID"": """ & Encoding.Default.GetString(regReplyDetail.MPID).Trim & """, "
            txtPIDdata = txtPIDdata & """FFName"": """ & Encoding.Default.GetString(regReplyDetail.FFName).Trim & """, "
            txtPIDdata = txtPIDdata & """MFName"": """ & Encoding.Default.GetString(regReplyDetail.MFName).Trim & """, "
            txtPIDdata = txtPIDdata & """FNat"": """ & Encoding.Default.GetString(regReplyDetail.FNat).Trim & """, "
            txtPIDdata = txtPIDdata & """MNat"": """ & Encoding.Default.GetString(regReplyDetail.MNat).Trim & """, "
            txtPIDdata = txtPIDdata & """ChangeNat"": """ & Encoding.Default.GetString(regReplyDetail.ChangeNat).Trim & """, "
            txtPIDdata = txtPIDdata & """DChangeNat"": """ & Encoding.Default.GetString(regReplyDetail.DChangeNat).Trim & """, "
            txtPIDdata = txtPIDdata & """Hid"": """ & Encoding.Default.GetString(regReplyDetail.Hid).Trim & """, "
            txtPIDdata = txtPIDdata & """HDesc"": """ & Encoding.Default.GetString(regReplyDetail.HDesc).Trim & """, "
            ' The last field has no trailing comma so that the object closes cleanly.
            txtPIDdata = txtPIDdata & """Reserve"": """ & Encoding.Default.GetString(regReplyDetail.Reserve).Trim & """"
            txtPIDdata = txtPIDdata & "}]);"
        Else
            txtReturnValue = HReturnValue
            ' Builds the error callback with the server code stored above in txtReturnValue.
            Call Send_0101_ERROR()
        End If
        Call Save_Log("OutputJson/ " & txtPIDdata)

    End Sub

    ''' <summary>
    ''' Builds a fixed payload with the same keys and order as the success callback and formats Dob
    ''' the same way. It touches neither the reader nor the server.
    ''' </summary>
    Private Sub Send_0101_TEST()

        txtPIDdata = ""
        txtPIDdata = "cardidcallback([{"
        txtPIDdata = txtPIDdata & """Reqno"": ""101"", "
        txtPIDdata = txtPIDdata & """returnCode"": ""0"", "
        txtPIDdata = txtPIDdata & """ActiveField"": ""1111111111111111111111111111111111111111111111111111111111111111"", "
        txtPIDdata = txtPIDdata & """PID"": ""1234567890121"", "
        txtPIDdata = txtPIDdata & """Title"": ""นาย"", "
        txtPIDdata = txtPIDdata & """FNAME"": ""สมชาย"", "
        txtPIDdata = txtPIDdata & """LNAME"": ""ใจดี"", "
        txtPIDdata = txtPIDdata & """Sex"": ""ชาย"", "

        Dim Dob As String
        Dob = "25200101"
        Dim sYear As String = Dob.Substring(0, 4)
        Dim sMonth As String = Dob.Substring(4, 2)
        Dim sDay As String = Dob.Substring(6, 2)
        Dob = sDay & "/" & sMonth & "/" & sYear

        txtPIDdata = txtPIDdata & """Dob"": """ & Dob & """, "
        txtPIDdata = txtPIDdata & """Nat"": ""ไทย"", "
        txtPIDdata = txtPIDdata & """HStat"": ""เจ้าบ้าน"", "
        txtPIDdata = txtPIDdata & """PStat"": ""มีภูมิลำเนาอยู่ในบ้านนี้"", "
        txtPIDdata = txtPIDdata & """DMoveIn"": ""25500101"", "
        txtPIDdata = txtPIDdata & """age"": ""38"", "
        txtPIDdata = txtPIDdata & """FPID"": ""0"", "
        txtPIDdata = txtPIDdata & """MPID"": ""1234567890122"", "
        txtPIDdata = txtPIDdata & """FFName"": ""สมศักดิ์"", "
        txtPIDdata = txtPIDdata & """MFName"": ""สมหญิง"", "
        txtPIDdata = txtPIDdata & """FNat"": ""ไทย"", "
        txtPIDdata = txtPIDdata & """MNat"": ""ไทย"", "
        txtPIDdata = txtPIDdata & """ChangeNat"": """", "
        txtPIDdata = txtPIDdata & """DChangeNat"": ""0"", "
        txtPIDdata = txtPIDdata & """Hid"": ""10000000000"", "
        txtPIDdata = txtPIDdata & """HDesc"": ""99/9#00##ซอยตัวอย่าง##ตำบลตัวอย่าง#อำเภอตัวอย่าง#จังหวัดตัวอย่าง"", "
        txtPIDdata = txtPIDdata & """Reserve"": ""ท้องถิ่นตัวอย่าง                        000000000000000000สมชาย                                                       ใจดี                          สมศักดิ์                      สมหญิง                        """
        txtPIDdata = txtPIDdata & "}]);"

        Call Save_Log("OutputJson/ " & txtPIDdata)

    End Sub

    ''' <summary>
    ''' Builds the same keys as the success callback, with "-" in every value except returnCode,
    ''' which carries txtReturnValue. The page therefore receives one payload shape for success and
    ''' for failure.
    ''' </summary>
    Private Sub Send_0101_ERROR()

        txtPIDdata = ""
        txtPIDdata = "cardidcallback([{"
        txtPIDdata = txtPIDdata & """Reqno"": ""-"", "
        txtPIDdata = txtPIDdata & """returnCode"": """ & txtReturnValue & """, "
        txtPIDdata = txtPIDdata & """ActiveField"": ""-"", "
        txtPIDdata = txtPIDdata & """PID"": ""-"", "
        txtPIDdata = txtPIDdata & """Title"": ""-"", "
        txtPIDdata = txtPIDdata & """FNAME"": ""-"", "
        txtPIDdata = txtPIDdata & """LNAME"": ""-"", "
        txtPIDdata = txtPIDdata & """Sex"": ""-"", "
        txtPIDdata = txtPIDdata & """Dob"": ""-"", "
        txtPIDdata = txtPIDdata & """Nat"": ""-"", "
        txtPIDdata = txtPIDdata & """HStat"": ""-"", "
        txtPIDdata = txtPIDdata & """PStat"": ""-"", "
        txtPIDdata = txtPIDdata & """DMoveIn"": ""-"", "
        txtPIDdata = txtPIDdata & """age"": ""-"", "
        txtPIDdata = txtPIDdata & """FPID"": ""-"", "
        txtPIDdata = txtPIDdata & """MPID"": ""-"", "
        txtPIDdata = txtPIDdata & """FFName"": ""-"", "
        txtPIDdata = txtPIDdata & """MFName"": ""-"", "
        txtPIDdata = txtPIDdata & """FNat"": ""-"", "
        txtPIDdata = txtPIDdata & """MNat"": ""-"", "
        txtPIDdata = txtPIDdata & """ChangeNat"": ""-"", "
        txtPIDdata = txtPIDdata & """DChangeNat"": ""-"", "
        txtPIDdata = txtPIDdata & """Hid"": ""-"", "
        txtPIDdata = txtPIDdata & """HDesc"": ""-"", "
        txtPIDdata = txtPIDdata & """Reserve"": ""-"""
        txtPIDdata = txtPIDdata & "}]);"

        Call Save_Log("OutputJson/ " & txtPIDdata)

    End Sub

    Private Sub Save_Log(ByVal strLog As String)

    End Sub

End Class

Namespace My.Resources

    ''' <summary>
    ''' Gives lazy, cached access to the assembly's "AMI4NBTCDLLs.Resources" resources and an
    ''' optional culture override for lookups.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager is built on first access and reused by every later access.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AMI4NBTCDLLs.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace
