Imports System.Windows.Forms
Imports TalteNex

' The start: the main window with the trial title, a file named at start opened in the tree.
Public Class StartTests

    Private Const Sample As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<library><book id=""b1"" lang=""en""><title>First</title><price>10</price></book>" & vbCrLf &
        "<book id=""b2""><title>Second</title></book></library>"

    <Fact>
    Public Sub StartWithAFileShowsItsNodesUnderTheTrialTitle()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Sample)
        Dim rows As New List(Of String)
        Dim title As String = Nothing
        UiHarness.Run(file,
            Sub(h)
                h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
                title = h.Main.Text
                rows.AddRange(h.Main.xtv.Controls.Cast(Of Control)().Select(Function(c) c.Text))
            End Sub)
        Assert.Contains("Day Trial", title)
        Assert.Contains(rows, Function(r) r.Contains("book") AndAlso r.Contains("b1"))
        Assert.Contains(rows, Function(r) r.Contains("Second"))
    End Sub

End Class
