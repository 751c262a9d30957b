Imports System.IO
Imports AMI4NBTCDLLs
Imports Xunit

''' <summary>
''' GetPID through the SCAPI stand-in, with a card file and a registry file of the test's own. One
''' class, as the stand-in's reader and the settings are shared by the whole process.
''' </summary>
Public Class ChkInfoCardTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "chkinfocard-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "card.txt"), "Citizenid=1101700203451" & vbLf & "ChipSerial=0A1B2C3D4E5F6071" & vbLf)
        File.WriteAllText(Path.Combine(folder, "registry.txt"), "PID|FNAME|Dob" & vbLf & "3100500123456|มาลี|25300722" & vbLf)
        Environment.SetEnvironmentVariable("CARD_FILE", Path.Combine(folder, "card.txt"))
        Environment.SetEnvironmentVariable("REGISTRY_FILE", Path.Combine(folder, "registry.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ARegistryHitGivesTheRecordWithDobAsDayMonthYear()
        Dim lookup As New ChkInfoCard()
        Dim answer As String = lookup.GetPID("3100500123456")
        Assert.Contains("""returnCode"": ""00000""", answer)
        Assert.Contains("""PID"": ""3100500123456""", answer)
        Assert.Contains("""FNAME"": ""มาลี""", answer)
        Assert.Contains("""Dob"": ""22/07/2530""", answer)

        ' A second call on the same instance sends no answer of the first one again.
        File.Delete(Path.Combine(folder, "card.txt"))
        answer = lookup.GetPID("3100500123456")
        Assert.Contains("""returnCode"": ""1100""", answer)
        Assert.Contains("""PID"": ""-""", answer)
    End Sub

    <Fact>
    Public Sub AnUnknownNumberGivesTheDashRecordWithThe0101ReturnCode()
        Dim answer As String = New ChkInfoCard().GetPID("3100500123457")
        Assert.Contains("""returnCode"": ""90001""", answer)
        Assert.Contains("""PID"": ""-""", answer)
    End Sub

    <Fact>
    Public Sub WithoutACardOnlyTheFixedNumberAnswers()
        File.Delete(Path.Combine(folder, "card.txt"))

        Dim answer As String = New ChkInfoCard().GetPID("3100500123456")
        Assert.Contains("""returnCode"": ""1100""", answer)
        Assert.Contains("""PID"": ""-""", answer)

        answer = New ChkInfoCard().GetPID("1234567890121")
        Assert.Contains("""PID"": ""1234567890121""", answer)
        Assert.Contains("""Dob"": ""01/01/2520""", answer)
    End Sub

End Class
