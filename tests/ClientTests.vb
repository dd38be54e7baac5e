' Drives the Client.MAIN form through its controls and checks two effects. The first is the
' message box text after Button1 submits an account ID. The second is the URL handed to the
' browser when the blog link is clicked, read back from a script named IExplore.exe that is put
' first on PATH.
Imports System.Reflection

<TestFixture()> _
Public Class ClientTests

    ' Types the account ID into the real MAIN form, clicks Button1 and returns the text of the
    ' MessageBox it opens, closing it.
    Private Shared Function ProcessTransaction(ByVal accountId As String) As String
        Dim form As New Client.MAIN()
        form.Show()
        form.Controls("TextBox1").Text = accountId
        Dim shown As String = Nothing
        ' The click blocks while the message box runs its modal loop, which still pumps messages,
        ' so this Timer's ticks run on the UI thread and can find and close the box. A tick that
        ' comes before the box exists finds no other form and waits 200 ms for the next one; if no
        ' box ever opens, the result stays Nothing.
        Dim timer As New Timer()
        timer.Interval = 200
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If open IsNot form Then
                                           shown = open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)
                                           open.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        DirectCast(form.Controls("Button1"), Button).PerformClick()
        timer.Stop()
        form.Close()
        Return shown
    End Function

    <Test()> _
    Public Sub ButtonProcessesTheTransactionThroughTheChain()
        Assert.That(ProcessTransaction("42"), [Is].EqualTo("Transaction Success"))
        Assert.That(ProcessTransaction(""), [Is].EqualTo("Transaction Failure"))
    End Sub

    <Test()> _
    Public Sub BlogLinkOpensTheBrowser()
        ' A shim first on PATH runs the browser stand-in of stubs/ and keeps what it prints.
        Dim stubs As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "stubs"))
        Dim shim As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "iexplore-shim")).FullName
        Dim printed As String = Path.Combine(shim, "printed.txt")
        File.Delete(printed)
        ' Writing to a .part file and then renaming it makes printed.txt appear only once
        ' complete, so the polling loop below never reads it half written.
        File.WriteAllText(Path.Combine(shim, "IExplore.exe"), "#!/bin/sh" & vbLf & "'" & stubs & "/IExplore.exe' ""$@"" > '" & printed & ".part' && mv '" & printed & ".part' '" & printed & "'" & vbLf)
        Process.Start("chmod", "+x " & shim & "/IExplore.exe").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", shim & ":" & Environment.GetEnvironmentVariable("PATH"))

        Dim form As New Client.MAIN()
        form.Show()
        Dim link As LinkLabel = form.Controls("LinkLabel1")
        ' OnLinkClicked is protected, so reflection raises LinkClicked just as a real click on the
        ' first link would.
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(link, New Object() {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        form.Close()
        ' Waits at most 100 × 100 ms = 10 s; if the file never appears, ReadAllText throws and the
        ' test fails.
        For i As Integer = 1 To 100
            If File.Exists(printed) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.That(File.ReadAllText(printed).Trim(), [Is].EqualTo("http://www.solnobex.example/blog"))
    End Sub
End Class
