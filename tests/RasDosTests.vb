''' <summary>
''' Tests rasdos.exe end to end by running it under mono as a separate process and comparing what it
''' prints, with success lines starting "1" and errors starting "0,Error:". Each test instance
''' writes a two-entry phonebook into its own temporary folder, points the program at it through
''' RAS_PHONEBOOK, and deletes the folder in Dispose.
''' </summary>
Public Class RasDosTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four levels up from the test binary folder to reach the folder that holds both src
    ''' and stubs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("rasdos").FullName
    Private ReadOnly phonebook As String = Path.Combine(folder, "rasphone.pbk")

    Public Sub New()
        ' Entries are separated by a blank line, and the accented names check that UTF-8 text
        ' survives the round trip.
        File.WriteAllText(phonebook, "[Oficina]" & vbLf & "PhoneNumber=5550100" & vbLf & vbLf & "[Conexión móvil]" & vbLf & "PhoneNumber=*99#" & vbLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Runs the built rasdos.exe under mono, as users do, and returns what it prints.</summary>
    Private Function Run(ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("mono") With {
            .RedirectStandardOutput = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .WorkingDirectory = folder}
        info.ArgumentList.Add(Path.Combine(Root, "src", "bin", "Debug", "net48", "rasdos.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        ' LANG and StandardOutputEncoding must agree on UTF-8, or the accented names would not
        ' compare equal.
        info.Environment("LANG") = "C.UTF-8"
        info.Environment("LD_LIBRARY_PATH") = Path.Combine(Root, "stubs", "bin")
        info.Environment("RAS_PHONEBOOK") = phonebook
        Using p = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a full pipe cannot block the child
            ' while the test waits.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.TrimEnd(vbCr, vbLf)
        End Using
    End Function

    <Fact>
    Public Sub HelpListsTheSwitches()
        Dim help = Run("/h")
        Assert.Contains("AYUDA DEL COMANDO 'RAS_DOS'.", help)
        For Each switch In {"- /l:", "- /c nombre:", "- /d id_conexión:", "- /h:"}
            Assert.Contains(switch, help)
        Next
    End Sub

    <Fact>
    Public Sub MissingOrUnknownSwitchIsAnError()
        Assert.Equal("0,Error: No se encuentra ningún parámetro", Run())
        Assert.Equal("0,Error: No se reconoce el parámetro", Run("/x"))
    End Sub

    <Fact>
    Public Sub ListPrintsTheEntriesInFileOrder()
        Assert.Equal("Oficina,Conexión móvil", Run("/l"))
        ' Text without any [section] header yields an empty list.
        File.WriteAllText(phonebook, "PhoneNumber=5550100" & vbLf)
        Assert.Equal("", Run("/l"))
    End Sub

    <Fact>
    Public Sub ConnectDialsOnlyAnEntryOfThePhonebook()
        Assert.Matches("^1,[1-9][0-9]*$", Run("/c", "Conexión móvil"))
        Assert.Equal("0,Error: No existe una conexión con ese nombre", Run("/c", "Casa"))
        Assert.Equal("0,Error: Falta el nombre de la conexión", Run("/c"))
    End Sub

    <Fact>
    Public Sub DisconnectHangsUpTheIdThatConnectPrinted()
        ' Connect prints "1,<id>", so field 1 is the id used for hangup.
        Dim id = Run("/c", "Oficina").Split(","c)(1)
        Assert.Equal("1", Run("/d", id))
        ' Once hung up, the same id can no longer be disconnected.
        Assert.Equal("0,Error: No se ha podido realizar la desconexión", Run("/d", id))
        Assert.Matches("^1,[1-9][0-9]*$", Run("/c", "Oficina"))
        Assert.Equal("0,Error: El id de la conexión no es correcto", Run("/d", "abc"))
        Assert.Equal("0,Error: Falta el id de la conexión", Run("/d"))
    End Sub

End Class
