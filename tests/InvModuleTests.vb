Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class InvModuleTests
    Implements IDisposable

    ' Each test gets its own empty data folder as NetPath.
    Public Sub New()
        NetPath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"
        IO.Directory.CreateDirectory(NetPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(NetPath, True)
    End Sub

    ' Runs act and closes each box it shows with Cancel; gives the titles of the boxes shown.
    Private Shared Function Boxes(act As Action) As List(Of String)
        Dim titles As New List(Of String)
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                            titles.Add(box.Text)
                                            box.DialogResult = DialogResult.Cancel
                                        Next
                                    End Sub
            closer.Start()
            act()
        End Using
        Return titles
    End Function

    Private Shared Sub NewInvoice(lines As Integer)
        cleanInvTop(IvTopRec0)
        IvTopRec0.name0 = "Smith"
        IvTopRec0.PageLen0 = lines.ToString
        For n As Integer = 1 To lines
            cleanInvline(ivlist0(n))
            ivlist0(n).Qty0 = n.ToString
            ivlist0(n).partname0 = "Part " & n
        Next
    End Sub

    <Fact>
    Public Sub SaveInvoiceWritesBothPagesAndTheHeader()
        Dim rc As Integer
        NewInvoice(25)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        saveInvoice("I", rc)

        cleanInvTop(IvTopRec0)
        loadone("Iinvtop.iv4", 0, rc, 20, IvTopLn)
        Assert.Equal("Smith", Trim(IvTopRec0.name0))
        Assert.Equal(25, Val(IvTopRec0.PageLen0))
        loadone("Iinvbot.iv4", 0, rc, 21, IvbotLn)
        Assert.Equal("Part 1", Trim(IvBot10.line0(0).partname0))
        loadone("Iinvbot2.iv4", 0, Val(IvTopRec0.Page2recnum0), 22, Ivbot2Ln)
        Assert.Equal("25", Trim(IvBot20.line0(4).Qty0))
        Assert.Equal("Part 25", Trim(IvBot20.line0(4).partname0))
    End Sub
End Class
