' Each test runs the built program in its own process, with SDOIAS_STORE naming a fresh store file.
Public Class AddRADIUSClientTests
    ''' <summary>
    ''' A random file name in the temp folder, never created here; it exists only once the program
    ''' saves a client, which ChecksTheValuesAndOptions relies on.
    ''' </summary>
    Private ReadOnly Store As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")

    ''' <summary>
    ''' Each argument goes in ArgumentList, so none needs quoting, and the store path reaches the
    ''' program only through SDOIAS_STORE.
    ''' </summary>
    Private Function Run(store As String, ParamArray args() As String) As String
        Dim start As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "AddRADIUSClient.dll"))
        For Each arg In args
            start.ArgumentList.Add(arg)
        Next
        start.Environment("SDOIAS_STORE") = store
        Using program = Process.Start(start)
            ' All output is read before WaitForExit, so a full output pipe cannot leave the child
            ' blocked while the test waits.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    ' Each client in the store as "name address secret".
    Private Function Clients() As String()
        ' Single throws unless a client has exactly one property 1028 and one 1026, so a missing
        ' or repeated property fails the test.
        Return XDocument.Load(Store).Root.Elements("client").Select(Function(c) String.Join(" ", c.Attribute("name").Value,
            c.Elements("property").Single(Function(p) p.Attribute("id").Value = "1028").Value,
            c.Elements("property").Single(Function(p) p.Attribute("id").Value = "1026").Value)).ToArray()
    End Function

    <Fact>
    Public Sub AddsClients()
        Assert.Contains("Client Srv1 added successfully", Run(Store, "-name:Srv1", "-address:192.0.2.10", "-secret:s3cret"))
        ' Options are accepted in any order, with a slash prefix and an upper-case option name.
        Assert.Contains("Client Srv2 added successfully", Run(Store, "-secret:other", "/NAME:Srv2", "-address:192.0.2.11"))
        Assert.Equal({"Srv1 192.0.2.10 s3cret", "Srv2 192.0.2.11 other"}, Clients())
    End Sub

    <Fact>
    Public Sub RefusesAnExistingName()
        Run(Store, "-name:Srv1", "-address:192.0.2.10", "-secret:s3cret")
        ' The second run uses another address, so the unchanged record shows that nothing was
        ' written.
        Assert.Contains("Client Srv1 already exists", Run(Store, "-name:Srv1", "-address:192.0.2.99", "-secret:s3cret"))
        Assert.Equal({"Srv1 192.0.2.10 s3cret"}, Clients())
    End Sub

    <Fact>
    Public Sub ChecksTheValuesAndOptions()
        Dim usage = "addradiusclient -name:FriendlyName -address:ClientIPAddress -secret:strClientSecret"
        Dim output = Run(Store, "-name:Srv1", "-address:192.0.2.10", "-secret:")
        Assert.Contains("Client Secret too long or missing", output)
        Assert.Contains(usage, output)
        Assert.Contains("Client Name too long or missing", Run(Store, "-name:" & New String("n"c, 257), "-address:192.0.2.10", "-secret:s"))
        ' An unknown option such as -key gets only the usage text.
        Assert.Contains(usage, Run(Store, "-name:Srv1", "-address:192.0.2.10", "-key:s"))
        Assert.False(File.Exists(Store))
    End Sub

    <Fact>
    Public Sub ReportsAnErrorWhileAdding()
        ' Store does not exist, so this path's folder is missing: loading falls back to an empty
        ' store, and saving fails.
        Dim output = Run(Path.Combine(Store, "missing", "ias.xml"), "-name:Srv1", "-address:192.0.2.10", "-secret:s")
        Assert.Contains("Error adding client Srv1: Error # ", output)
        Assert.DoesNotContain("added successfully", output)
        ' A store that cannot be read fails the lookup, which is no sign that the name exists.
        File.WriteAllText(Store, "not xml")
        ' Text that is not XML makes XDocument.Load throw before any name lookup.
        output = Run(Store, "-name:Srv1", "-address:192.0.2.10", "-secret:s")
        Assert.Contains("Error adding client Srv1: Error # ", output)
        Assert.DoesNotContain("already exists", output)
    End Sub
End Class
