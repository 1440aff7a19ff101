' Adds a customer, saves an invoice of the given items for it and prints the invoice as read back.
' Arguments: data folder (ending in a slash), customer name, then items as "quantity part name".
Module Example
    Sub Main(args As String())
        NetPath = args(0)
        Loadcust("ANamedata.bw1", custendi, custln)
        Dim custnum As Integer = custendi + 1
        ClearcustRecord()
        custrec0.custnum0 = custnum.ToString
        custrec0.name0 = BCaseF(args(1))
        saveone("ANamedata.bw1", 0, custnum, 10, custln)
        Loadcust("ANamedata.bw1", custendi, custln)

        Dim rc As Integer
        Dim items As Integer = args.Length - 2
        cleanInvTop(IvTopRec0)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        IvTopRec0.Actnum0 = custaray0(custnum).custnum0
        IvTopRec0.name0 = custaray0(custnum).name0
        For n As Integer = 1 To items
            Dim item() As String = args(n + 1).Split(" ".ToCharArray(), 2)
            cleanInvline(ivlist0(n))
            ivlist0(n).Qty0 = item(0)
            ivlist0(n).partname0 = item(1)
        Next
        IvTopRec0.PageLen0 = items.ToString
        saveInvoice("I", rc)

        loadone("Iinvtop.iv4", 0, rc, 20, IvTopLn)
        Console.WriteLine("Invoice " & Trim(IvTopRec0.recordnum0) & " for customer " & IvTopRec0.Actnum0 & " " & Trim(IvTopRec0.name0))
        loadone("Iinvbot.iv4", 0, rc, 21, IvbotLn)
        If Val(IvTopRec0.PageLen0) > 20 Then loadone("Iinvbot2.iv4", 0, Val(IvTopRec0.Page2recnum0), 22, Ivbot2Ln)
        For n As Integer = 1 To Val(IvTopRec0.PageLen0)
            Dim line As InvLine = If(n <= 20, IvBot10.line0(n - 1), IvBot20.line0(n - 21))
            Console.WriteLine(Trim(line.Qty0) & " " & Trim(line.partname0))
        Next
    End Sub
End Module
