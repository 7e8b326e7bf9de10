<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests

    Private Shared Function Find(form As Form, name As String) As Control
        Return form.Controls.Find(name, True)(0)
    End Function

    <Fact>
    Public Sub StartOpensTheWindowWithTheLogo()
        Using form As New Form1
            form.Show()
            Assert.True(form.Visible)
            Dim logo As Image = CType(Find(form, "pbImage"), PictureBox).Image
            Assert.True(logo.Width > 32 AndAlso logo.Height > 28)
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonClosesTheWindow()
        Dim form As New Form1
        form.Show()
        CType(Find(form, "cmdClose"), Button).PerformClick()
        ' Clicking Close disposes the shown form, so it is not wrapped in Using and disposal is
        ' the thing checked.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub PrintSendsTheLogoThenTheReceipt()
        Dim spool As String = Environment.GetEnvironmentVariable("PRINTER_SPOOL")
        ' Counting the existing "d" files first lets the test judge only the jobs this click adds;
        ' PRINTER_SPOOL must name an existing folder.
        Dim before As Integer = IO.Directory.GetFiles(spool, "d*").Length
        Using form As New Form1, closer As New Timer With {.Interval = 200}
            ' Closes the message boxes, as a person would, from inside their modal loop.
            AddHandler closer.Tick, Sub()
                                        ' ToArray takes a copy because closing forms changes
                                        ' Application.OpenForms during the loop.
                                        For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                            If open IsNot form Then open.Close()
                                        Next
                                    End Sub
            form.Show()
            closer.Start()
            ' PerformClick runs the print handler to its end, while the message boxes' own loops
            ' keep the timer ticking.
            CType(Find(form, "cmdPrint"), Button).PerformClick()
        End Using
        Dim jobs() As String = IO.Directory.GetFiles(spool, "d*")
        ' Indexing from before assumes the new job names sort after the old ones and in printing
        ' order.
        Array.Sort(jobs)
        Assert.Equal(before + 2, jobs.Length)
        ' The logo job must carry no font resource, while the receipt job after it must.
        Assert.DoesNotContain("%%BeginResource: font", IO.File.ReadAllText(jobs(before)))
        Assert.Contains("%%BeginResource: font", IO.File.ReadAllText(jobs(before + 1)))
    End Sub

End Class
