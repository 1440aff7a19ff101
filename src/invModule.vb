''' <summary>
''' Holds the shared state and fixed-width record layouts for an invoicing program, along with the
''' routines that move those records between global variables and random-access files under NetPath.
''' An invoice is split across three files per prefix: a 512-character header, a 2560-character
''' first page of 20 lines, and an optional 7680-character second page of 60 lines. Both pages are
''' built from 128-character line records. loadone and saveone move one record between a file and
''' the matching global, chosen by a numeric type code. saveInvoice and Loadcust build on saveone,
''' and FindEmptyInvoice opens the header file directly. Callers fill globals such as IvTopRec0,
''' ivlist0 and custrec0 before saving, and read them after loading.
''' </summary>
Module invModule
    Public A, B, C, D As String
    Public Rub As String
    ''' <summary>
    ''' Prepended by plain concatenation to every file name opened in this module, so any directory
    ''' separator must be part of this value.
    ''' </summary>
    Public NetPath As String
    ''' <summary>
    ''' Filled by loaddate: two-digit day and month, a four-digit year and a dash separator, all
    ''' kept as strings.
    ''' </summary>
    Public datemonth0 As String, datedash0 As String, dateyear0 As String, dateday0 As String
    'Invoice types
    Public Structure memo
        ''' <summary>
        ''' One 256-character text record, read and written under type code 11.
        ''' </summary>
        <VBFixedString(256)> Dim TextMemo0 As String
    End Structure
    Public memo0 As memo
    '----------------------------------------
    Public Structure notes
        ''' <summary>
        ''' One 2000-character text record, read and written under type code 12.
        ''' </summary>
        <VBFixedString(2000)> Dim TextNotes0 As String
    End Structure
    Public notes0 As notes
    '-----------------------------
    Public Structure cust
        ''' <summary>
        ''' The field widths add up to 464, the value of custln. Loadcust slices raw records by
        ''' character offsets that depend on this exact field order.
        ''' </summary>
        <VBFixedString(5)> Dim custnum0 As String
        <VBFixedString(40)> Dim name0 As String
        <VBFixedString(15)> Dim first0 As String
        <VBFixedString(30)> Dim contact0 As String
        <VBFixedString(40)> Dim add0 As String
        <VBFixedString(30)> Dim city0 As String
        <VBFixedString(8)> Dim post0 As String
        <VBFixedString(14)> Dim ph0 As String
        <VBFixedString(14)> Dim fax0 As String
        <VBFixedString(14)> Dim MOB0 As String
        <VBFixedString(2)> Dim term0 As String
        <VBFixedString(16)> Dim spare10 As String
        <VBFixedString(16)> Dim code0 As String
        <VBFixedString(1)> Dim pointYN0 As String
        <VBFixedString(14)> Dim pointBAL0 As String
        <VBFixedString(6)> Dim lastinv0 As String
        <VBFixedString(10)> Dim lastdate0 As String
        <VBFixedString(1)> Dim rate0 As String
        <VBFixedString(1)> Dim md0 As String
        <VBFixedString(15)> Dim credact0 As String
        <VBFixedString(14)> Dim taxnum0 As String
        <VBFixedString(3)> Dim serday0 As String
        <VBFixedString(48)> Dim email0 As String
        <VBFixedString(5)> Dim LINK0 As String
        <VBFixedString(1)> Dim add2Tag0 As String
        <VBFixedString(40)> Dim Dadd0 As String
        <VBFixedString(30)> Dim Dcity0 As String
        <VBFixedString(8)> Dim Dpost0 As String
        <VBFixedString(1)> Dim locktag0 As String
        <VBFixedString(1)> Dim doc0 As String
        <VBFixedString(3)> Dim ccat0 As String
        <VBFixedString(1)> Dim ActToPay0 As String
        <VBFixedString(1)> Dim ActType0 As String
        <VBFixedString(15)> Dim spare0 As String
        <VBFixedString(1)> Dim chTag0 As String
    End Structure
    ''' <summary>
    ''' The single customer record that saveone writes under type code 10.
    ''' </summary>
    Public custrec0 As cust
    ''' <summary>
    ''' After Loadcust, holds every customer indexed from 1 by record position, with 500 empty slots
    ''' past the last one.
    ''' </summary>
    Public custaray0() As cust
    Public custendi As Int32, custrecnum As Int32
    ''' <summary>
    ''' Record length of the customer file; it equals the sum of the cust field widths.
    ''' </summary>
    Public custln As Int32 = 464

    '-----------------------------Invoice version types
    Public Structure InvLine
        ''' <summary>
        ''' The line field widths add up to 128, so 20 lines fill a 2560 page-one record and 60
        ''' lines fill a 7680 page-two record.
        ''' </summary>
        <VBFixedString(5)> Dim recordNum0 As String
        <VBFixedString(8)> Dim FileName0 As String
        <VBFixedString(6)> Dim Qty0 As String
        <VBFixedString(15)> Dim partnum0 As String
        <VBFixedString(45)> Dim partname0 As String
        <VBFixedString(1)> Dim Points0 As String
        <VBFixedString(10)> Dim cost0 As String
        <VBFixedString(4)> Dim tax0 As String
        <VBFixedString(10)> Dim Sell0 As String
        <VBFixedString(10)> Dim Retail0 As String
        <VBFixedString(1)> Dim TaxBeforMarkup0 As String
        <VBFixedString(6)> Dim bin0 As String
        <VBFixedString(6)> Dim linkQty0 As String
        <VBFixedString(1)> Dim spare0 As String
    End Structure
    Public Structure InvTop
        ''' <summary>
        ''' The header field widths add up to 512, matching IvTopLn.
        ''' </summary>
        <VBFixedString(5)> Dim recordnum0 As String
        <VBFixedString(1)> Dim IPre0 As String
        <VBFixedString(1)> Dim Stat0 As String
        <VBFixedString(1)> Dim printStat0 As String
        ''' <summary>
        ''' Read with Val; saveInvoice writes a second page only when this value is above 20.
        ''' </summary>
        <VBFixedString(2)> Dim PageLen0 As String
        <VBFixedString(5)> Dim Page2recnum0 As String    '---for page #2 linked
        <VBFixedString(5)> Dim Actnum0 As String
        <VBFixedString(5)> Dim LinkedActnum0 As String
        <VBFixedString(40)> Dim name0 As String
        <VBFixedString(15)> Dim first0 As String
        <VBFixedString(30)> Dim contact0 As String
        <VBFixedString(40)> Dim add0 As String
        <VBFixedString(30)> Dim city0 As String
        <VBFixedString(8)> Dim post0 As String
        <VBFixedString(40)> Dim Dadd0 As String
        <VBFixedString(30)> Dim Dcity0 As String
        <VBFixedString(8)> Dim Dpost0 As String
        <VBFixedString(1)> Dim add2tag0 As String
        <VBFixedString(1)> Dim sentEmail0 As String
        <VBFixedString(14)> Dim ph0 As String
        <VBFixedString(14)> Dim fax0 As String
        <VBFixedString(14)> Dim MOB0 As String
        <VBFixedString(2)> Dim term0 As String
        <VBFixedString(1)> Dim rate0 As String
        <VBFixedString(1)> Dim md0 As String
        <VBFixedString(2)> Dim IDay0 As String
        <VBFixedString(2)> Dim IMonth0 As String
        <VBFixedString(4)> Dim IYear0 As String
        <VBFixedString(16)> Dim order0 As String
        <VBFixedString(16)> Dim spare10 As String
        <VBFixedString(16)> Dim code0 As String
        <VBFixedString(16)> Dim job0 As String
        <VBFixedString(14)> Dim taxnum0 As String ' spare
        <VBFixedString(8)> Dim crdate0 As String     ' yyyymmdd
        <VBFixedString(11)> Dim invTotal0 As String
        <VBFixedString(10)> Dim PartPaid0 As String
        <VBFixedString(10)> Dim LabourTot0 As String ' spare
        <VBFixedString(10)> Dim invtaxtot0 As String
        <VBFixedString(10)> Dim ProfitXTaxTot0 As String
        <VBFixedString(14)> Dim pointBAL0 As String
        <VBFixedString(3)> Dim Staff0 As String
        <VBFixedString(10)> Dim PaymentType0 As String
        <VBFixedString(1)> Dim locktag0 As String
        <VBFixedString(1)> Dim doctag0 As String  ' spare
        <VBFixedString(1)> Dim hiretag0 As String
        <VBFixedString(5)> Dim ArayRecNum0 As String
        <VBFixedString(5)> Dim time0 As String
        <VBFixedString(5)> Dim pda0 As String
        <VBFixedString(8)> Dim notUsed0 As String
    End Structure
    ''' <summary>
    ''' Indexes 1 to 80 hold the invoice lines: saveInvoice sends 1 to 20 to page one and 21 to 80
    ''' to page two, and index 0 is not copied.
    ''' </summary>
    Public ivlist0(80) As InvLine
    Public Pre As String
    Public IvTopRec0 As InvTop
    ''' <summary>
    ''' Header record length, equal to the sum of the InvTop field widths.
    ''' </summary>
    Public IvTopLn As Integer = 512
    Public IvAray0() As InvTop
    Public IvArayEndi, IvArayRecNum As Integer
    Public InvEndi As Integer
    ''' <summary>
    ''' saveInvoice and FindEmptyInvoice both use J as scratch, so its value does not survive calls
    ''' to them.
    ''' </summary>
    Public InvNumber, H, I, J, K, P, Q, CNT As Int32

    Public Structure ivbot1
        <VBFixedString(2560)> Dim line0() As InvLine
    End Structure
    ''' <summary>
    ''' Page one is allocated once with 20 lines (indexes 0 to 19); loadone and saveone read and
    ''' write this array in place.
    ''' </summary>
    Public IvBot10 As New ivbot1 With {.line0 = New InvLine(19) {}}
    Public IvbotLn As Int32 = 2560

    Public Structure ivbot2
        <VBFixedString(7680)> Dim line0() As InvLine
    End Structure
    ''' <summary>
    ''' Page two is allocated once with 60 lines (indexes 0 to 59).
    ''' </summary>
    Public IvBot20 As New ivbot2 With {.line0 = New InvLine(59) {}}
    Public Structure strivbot2
        <VBFixedString(7680)> Dim str20 As String
    End Structure
    Public strivbot20 As strivbot2
    ''' <summary>
    ''' Page-two record length, 60 lines of 128 characters.
    ''' </summary>
    Public Ivbot2Ln As Int32 = 7680

    ''' <summary>
    ''' Five-character value written under type code 0.
    ''' </summary>
    <VBFixedString(5)> Public reci0 As String


    ''' <summary>
    ''' Resets every header field except recordnum0 to a blank or default of full width. loaddate
    ''' runs first so the invoice day, month and year use the current clock. crdate0 joins year,
    ''' month and day into the yyyymmdd form noted on that field.
    ''' </summary>
    Public Sub cleanInvTop(ByRef invtopclean0 As InvTop)
        loaddate()
        With invtopclean0
            .IPre0 = Space(1) : .Stat0 = Space(1) : .printStat0 = "0" : .PageLen0 = " 0" : .Page2recnum0 = Space(5) : .Actnum0 = Space(5) : .LinkedActnum0 = Space(5)
            .name0 = Space(40) : .first0 = Space(15) : .contact0 = Space(30) : .add0 = Space(40) : .city0 = Space(30) : .post0 = Space(8)
            .Dadd0 = Space(40) : .Dcity0 = Space(30) : .Dpost0 = Space(8)
            .add2tag0 = "0" : .sentEmail0 = "0" : .ph0 = Space(14) : .fax0 = Space(14) : .MOB0 = Space(14) : .term0 = "07" : .rate0 = "R" : .md0 = "D"
            .IDay0 = dateday0 : .IMonth0 = datemonth0 : .IYear0 = dateyear0
            .order0 = Space(16) : .spare10 = Space(16) : .code0 = Space(16) : .job0 = Space(16)

            .taxnum0 = Space(14) : .crdate0 = dateyear0 & datemonth0 & dateday0
            .invTotal0 = Space(11) : .PartPaid0 = Space(10) : .LabourTot0 = Space(10) : .invtaxtot0 = Space(10) : .ProfitXTaxTot0 = Space(10)
            .pointBAL0 = Space(14) : .Staff0 = Space(3) : .PaymentType0 = Space(10) : .locktag0 = "0" : .doctag0 = "0" : .hiretag0 = "0" : .ArayRecNum0 = Space(5) : .time0 = Space(5) : .pda0 = Space(5) : .notUsed0 = Space(8)

        End With
    End Sub

    ''' <summary>
    ''' Blanks one line to the full width of each field. Retail0 and TaxBeforMarkup0 start as "0"
    ''' rather than blank.
    ''' </summary>
    Public Sub cleanInvline(ByRef invLineClean0 As InvLine)
        With invLineClean0
            .recordNum0 = Space(5)
            .FileName0 = Space(8)
            .Qty0 = Space(6)
            .partnum0 = Space(15)
            .partname0 = Space(45)
            .Points0 = Space(1)
            .cost0 = Space(10)
            .tax0 = Space(4)
            .Sell0 = Space(10)
            .Retail0 = "0" & Space(9)
            .TaxBeforMarkup0 = "0"
            .bin0 = Space(6)
            .linkQty0 = Space(6)
            .spare0 = " "
        End With
    End Sub
    ''' <summary>
    ''' Resets custrec0 to defaults but leaves custnum0 as it was, so the caller must set the
    ''' number. Short values such as " " are padded to each field's declared width when FilePut
    ''' writes the record.
    ''' </summary>
    Public Sub ClearcustRecord()
        With custrec0
            .name0 = " " : .first0 = " " : .contact0 = " " : .add0 = "  " : .city0 = " " : .post0 = " "
            .ph0 = " " : .fax0 = " " : .MOB0 = " " : .term0 = "7" : .spare10 = " " : .code0 = " " : .pointYN0 = "0"
            .pointBAL0 = "0"
            .lastinv0 = " " : .lastdate0 = " " : .rate0 = "R"
            .md0 = "D"
            .credact0 = " " : .taxnum0 = " " : .serday0 = " "
            .email0 = " "
            .LINK0 = " " : .add2Tag0 = "0" : .Dadd0 = " " : .Dcity0 = " " : .Dpost0 = " "
            .locktag0 = "0" : .doc0 = "0"
            .ccat0 = "0" : .ActToPay0 = "0"
            .ActType0 = "0"
            .spare0 = Space(15) : .chTag0 = " "
        End With
    End Sub
    Public Sub loaddate()
        ' Str puts a leading space before a positive number, so LTrim removes it before
        ' zero-padding; a day of 5 becomes "05".
        dateday0 = Right(("0" & LTrim(Str(Day(Now)))), 2)
        datemonth0 = Right(("0" & LTrim(Str(Month(Now)))), 2)
        datedash0 = "-"
        ' Mid from position 2 skips the sign space that Str adds and keeps the four year digits.
        dateyear0 = Mid(Str(Year(Now)), 2, 4)
    End Sub
    ''' <summary>
    ''' Capitalises the first character and each character that follows a space, period or comma,
    ''' leaving all others as they are. For example, "john smith,jr" becomes "John Smith,Jr". The
    ''' Mid statement changes only the ByVal copy.
    ''' </summary>
    Function BCaseF(ByVal textdata As String) As String
        Dim index As Integer
        ' Text whose trimmed length is 0 or 1 is returned unchanged.
        If Trim(textdata).Length < 2 Then
            Return (textdata)
        End If
        Mid(textdata, 1, 1) = UCase(Mid(textdata, 1, 1))
        For index = 2 To Len(textdata)
            If (Mid(textdata, index - 1, 1) = " ") Or (Mid(textdata, index - 1, 1) = ".") Or (Mid(textdata, index - 1, 1) = ",") Then
                Mid(textdata, index, 1) = UCase(Mid(textdata, index, 1))
            End If
        Next index
        Return (textdata)
    End Function
    ''' <summary>
    ''' Opens the file as random records of ln characters, locked against other readers and writers.
    ''' It sets endi to the record count, then reads record rcnum into the global chosen by typ: 11
    ''' memo0, 12 notes0, 20 IvTopRec0, 21 IvBot10, 22 IvBot20. Any other code only reports the
    ''' count. On an unrecovered error, endi is 0 and a message is shown.
    ''' </summary>
    Public Sub loadone(ByVal openname As String, ByRef endi As Integer, ByRef rcnum As Integer, ByVal typ As Integer, ByVal ln As Integer)
        Dim error0 As Integer = 0
        On Error GoTo On_error_1
        FileOpen(1, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        ' Format with "0" rounds the quotient to a whole number; a 1536-character file with ln 512
        ' gives endi 3.
        endi = Format(LOF(1) / ln, "0")
        ' Random mode creates a missing file, so under type 0 an empty file is closed and deleted
        ' again, leaving endi at 0.
        If endi = 0 And typ = 0 Then
            FileClose(1)
            If FileLen(NetPath & openname) = 0 Then
                Kill(NetPath & openname)
            End If
            Exit Sub
        End If

        If typ = 11 Then
            ' Record 1 of the memo and notes files is never read; asking for it yields a two-space
            ' text instead.
            If rcnum = 1 Then
                memo0.TextMemo0 = "  "
            Else
                FileGet(1, memo0, rcnum)
            End If
        End If
        If typ = 12 Then
            If rcnum = 1 Then
                notes0.TextNotes0 = "  "
            Else
                FileGet(1, notes0, rcnum)
            End If
        End If
        If typ = 20 Then
            FileGet(1, IvTopRec0, rcnum)
        End If
        If typ = 21 Then
            ' All 20 lines are read as one block from a single 2560-character record into the
            ' preallocated array.
            FileGet(1, IvBot10.line0, rcnum, , False)
        End If
        If typ = 22 Then
            FileGet(1, IvBot20.line0, rcnum, , False)
        End If

        ' File number 1 is shared by loadone, saveone and FindEmptyInvoice, so it must be closed
        ' before the next of them opens it.
        FileClose(1)
        Exit Sub

        ' ---------------------------------------------------------------------------------------------------------------------------
On_error_1:
        ' ---------------------------------------------------------------------------------------------------------------------------
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            error0 = error0 + 1
            ' On the sixth attempt the user is asked. Retry starts the count again and resumes,
            ' so the user is asked again after six more attempts. Cancel falls through to the
            ' failure message.
            If error0 = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File Locked") = MsgBoxResult.Retry Then
                    error0 = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If

        ' Reached for any other error or after Cancel; endi is set to 0 so the caller sees no
        ' records.
        FileClose(1)
        endi = 0
        MsgBox(openname & " Record could not be loaded " & Str(Err.Number) & " - " & Err.Description & " loadone")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Mirrors loadone for writing. It puts the global chosen by typ at record rcnum: 0 reci0, 10
    ''' custrec0, 11 memo0, 12 notes0, 20 IvTopRec0, 21 IvBot10, 22 IvBot20. Type 23 appends IvBot20
    ''' as a new record. endi receives the record count from before the write.
    ''' </summary>
    Public Sub saveone(ByVal openname As String, ByRef endi As Integer, ByRef rcnum As Integer, ByVal typ As Integer, ByVal ln As Integer)
        Dim error0 As Integer = 0
        On Error GoTo on_error_1
        FileOpen(1, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        endi = Format(LOF(1) / ln, "0")
        If typ = 0 Then
            FilePut(1, reci0, rcnum)
        End If
        If typ = 10 Then
            FilePut(1, custrec0, rcnum)
        End If
        If typ = 11 Then
            FilePut(1, memo0, rcnum)
        End If
        If typ = 12 Then
            FilePut(1, notes0, rcnum)
        End If
        If typ = 20 Then
            FilePut(1, IvTopRec0, rcnum)
        End If
        If typ = 21 Then
            FilePut(1, IvBot10.line0, rcnum, , False)
        End If
        If typ = 22 Then
            FilePut(1, IvBot20.line0, rcnum, , False)
        End If
        ' Appends after the last record and returns its number: with 3 records in the file, endi
        ' is 3, the page lands in record 4, and rcnum becomes 4.
        If typ = 23 Then
            FilePut(1, IvBot20.line0, endi + 1, , False)
            rcnum = endi + 1
        End If

        FileClose(1)
        Exit Sub

        ' ---------------------------------------------------------------------------------------------------------------------------
on_error_1:
        ' ---------------------------------------------------------------------------------------------------------------------------
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            error0 = error0 + 1
            If error0 = 6 Then
                If MsgBox(NetPath & openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File Locked") = MsgBoxResult.Retry Then
                    error0 = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If

        ' On failure rcnum is left untouched, so a caller that appends with type 23 keeps whatever
        ' number it passed in.
        FileClose(1)
        endi = 0
        MsgBox(openname & " Record could not be saved (saveone) " & Str(Err.Number) & " - " & Err.Description & " saveone")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Saves the invoice held in ivlist0 and IvTopRec0 under record rcnum of the prefix's files.
    ''' Page one is written first, then page two if there are more than 20 lines, and the header
    ''' last.
    ''' </summary>
    Public Sub saveInvoice(ByVal Prefix As String, ByVal rcnum As Int32)
        Dim loop0 As Integer = 0
        Do
            ' Shifts the 1-based ivlist0 into the 0-based page array: ivlist0(1) goes to line0(0),
            ' up to ivlist0(20) going to line0(19).
            IvBot10.line0(loop0) = ivlist0(loop0 + 1)
            loop0 = loop0 + 1
        Loop Until loop0 > 19
        Dim openname As String = Prefix & "invbot.iv4"
        ' Page one shares the header's record number in its own file.
        Call saveone(openname, 0, rcnum, 21, IvbotLn)
        If Val(IvTopRec0.PageLen0) > 20 Then
            loop0 = 0
            Do
                ' ivlist0(21) to ivlist0(80) fill page-two slots 0 to 59.
                IvBot20.line0(loop0) = ivlist0(loop0 + 21)
                loop0 = loop0 + 1
            Loop Until loop0 > 59
            ' An existing page-2 record is overwritten in place. Otherwise a new one is appended
            ' and its number is stored in the header, or 0 when the append fails.
            If Val(IvTopRec0.Page2recnum0) > 0 Then
                openname = Prefix & "invbot2.iv4"
                Call saveone(openname, 0, Val(IvTopRec0.Page2recnum0), 22, Ivbot2Ln)
            Else
                openname = Prefix & "invbot2.iv4"
                J = 0
                Call saveone(openname, 0, J, 23, Ivbot2Ln)
                IvTopRec0.Page2recnum0 = J.ToString
            End If
        End If
        ' The header is written last so it carries the page-two record number set above, plus its
        ' own record number and the prefix.
        IvTopRec0.recordnum0 = rcnum.ToString
        IvTopRec0.IPre0 = Prefix
        openname = Prefix & "invtop.iv4"
        Call saveone(openname, 0, rcnum, 20, IvTopLn)
    End Sub
    ''' <summary>
    ''' Reserves a header record for a new invoice and returns its number in rcnum. It writes
    ''' whatever IvTopRec0 currently holds there, with locktag0 set to "1", so the caller prepares
    ''' IvTopRec0 first. rcnum 0 means the file is full.
    ''' </summary>
    Public Sub FindEmptyInvoice(ByVal openname As String, ByVal endi As Integer, ByRef rcnum As Integer, ByVal ln As Integer)
        Dim error0 As Integer = 0
        Dim loop0 As Integer
        On Error GoTo on_error_1
        FileOpen(1, NetPath & openname, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.LockReadWrite, ln)
        ' endi is ByVal, so this count never reaches the caller.
        endi = Format(LOF(1) / ln, "0")
        If endi = 0 Then
            ' An empty file gets its first invoice at record 1.
            rcnum = 1 : IvTopRec0.recordnum0 = "00001" : IvTopRec0.locktag0 = "1"
            FilePut(1, IvTopRec0, rcnum)
            FileClose(1)
            Exit Sub
        End If
        ' Only the tail of the file is searched: with endi 50, J is 30 and records 30 to 50 are
        ' checked; with fewer than 21 records, the search starts at 1.
        If endi - 20 < 1 Then
            J = 1
        Else
            J = endi - 20
        End If
        Dim invtop0 As InvTop
        For loop0 = J To endi
            FileGet(1, invtop0, loop0)
            ' A record is reused only if its name reads "* DELETED *" in any letter case and it is
            ' not locked.
            If UCase(Trim(invtop0.name0)) = "* DELETED *" And invtop0.locktag0 = "0" Then
                rcnum = loop0
                MsgBox("A Deleted Invoice was found in the last 20 Invoices!" & Chr(13) & "The new Invoice will be saved to " & Mid(openname, 1, 1) & rcnum.ToString, MsgBoxStyle.Information, "Save New Invoice")
                ' Formats the record number to five digits to fill recordnum0 exactly, as in
                ' "00030".
                IvTopRec0.recordnum0 = Format(rcnum, "00000") : IvTopRec0.locktag0 = "1"
                FilePut(1, IvTopRec0, rcnum)
                FileClose(1)
                Exit Sub
            End If
        Next
        ' New records are appended up to record 9000: endi 8999 gives record 9000, and endi 9000
        ' or more returns rcnum 0 without writing.
        If endi < 9000 Then
            rcnum = endi + 1 : IvTopRec0.recordnum0 = Format(rcnum, "00000") : IvTopRec0.locktag0 = "1"
            FilePut(1, IvTopRec0, rcnum)
            FileClose(1)
            Exit Sub
        Else
            rcnum = 0
            FileClose(1)
            Exit Sub
        End If

'---------------------------------------------------------------------------------------------------------------------------
on_error_1:
'---------------------------------------------------------------------------------------------------------------------------
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            error0 = error0 + 1
            If error0 = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File Locked") = MsgBoxResult.Retry Then
                    error0 = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        FileClose(1)
        endi = 0
        MsgBox(openname & " Record could not be loaded " & Str(Err.Number) & " - " & Err.Description & " FindEmptyInvoice")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Loads every customer record into custaray0 and sets endi to the count. It first counts
    ''' records through file number 2 in Random mode, then rereads the file as a raw stream and
    ''' slices each record into fields. Slot 1 is always replaced by the cash customer.
    ''' </summary>
    Public Sub Loadcust(ByVal openname As String, ByRef endi As Integer, ByVal ln As Integer)

        Dim error0 As Integer = 0
        Dim index As Integer
        On Error GoTo on_error_1

        FileOpen(2, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        endi = Format(LOF(2) / ln, "0")
        ' A file with 0 or 1 records starts a new list holding only the cash customer in slot 1.
        ' Nothing is written to disk, and endi is returned as 1.
        If endi < 2 Then
            FileClose(2)

            ' The array keeps 500 spare slots past the last customer for new entries.
            ReDim custaray0(endi + 500)
            ClearcustRecord()
            custrec0.custnum0 = "1" : custrec0.name0 = "Cash Customer" : custrec0.rate0 = "R" : custrec0.term0 = "5" : custrec0.md0 = "D"
            custaray0(1) = custrec0
            MsgBox("Starting a new customer file", MsgBoxStyle.Information Or MsgBoxStyle.SystemModal, "Invoicing")
            endi = 1
            Exit Sub
        End If
        FileClose(2)
        endi = 1
        ' The file is reopened read-only while still sharing read and write access, so other users
        ' are not locked out during the bulk read.
        Dim custfile0 As IO.FileStream = New IO.FileStream((NetPath & openname), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, ln)
        endi = custfile0.Length / ln
        Dim linein0 As New IO.StreamReader(custfile0, System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage))
        ReDim custaray0(endi + 500)
        ' Each ReadBlock fills the first ln characters, which is one whole customer record per
        ' pass.
        Dim buffer3(ln) As Char
        ' The Mid offsets are 1-based character positions in the 464-character record. The reader
        ' decodes with the ANSI code page that FilePut writes in, so each stored byte reads back as
        ' one char.
        For index = 1 To endi
            linein0.ReadBlock(buffer3, 0, ln)
            ' The customer number comes from the record position rather than the stored field;
            ' record 7 becomes "00007".
            custaray0(index).custnum0 = Trim(Format(index, "00000"))
            custaray0(index).name0 = Mid(buffer3, 6, 40)
            custaray0(index).first0 = Mid(buffer3, 46, 15)
            custaray0(index).contact0 = Mid(buffer3, 61, 30)
            custaray0(index).add0 = Mid(buffer3, 91, 40)
            custaray0(index).city0 = Mid(buffer3, 131, 30)
            custaray0(index).post0 = Mid(buffer3, 161, 8)
            custaray0(index).ph0 = Mid(buffer3, 169, 14)
            custaray0(index).fax0 = Mid(buffer3, 183, 14)
            custaray0(index).MOB0 = Mid(buffer3, 197, 14)
            custaray0(index).term0 = Mid(buffer3, 211, 2)
            custaray0(index).spare10 = Mid(buffer3, 213, 16)
            custaray0(index).code0 = Mid(buffer3, 229, 16)
            custaray0(index).pointYN0 = Mid(buffer3, 245, 1)
            custaray0(index).pointBAL0 = Mid(buffer3, 246, 14)
            custaray0(index).lastinv0 = Mid(buffer3, 260, 6)
            custaray0(index).lastdate0 = Mid(buffer3, 266, 10)
            custaray0(index).rate0 = Mid(buffer3, 276, 1)
            custaray0(index).md0 = Mid(buffer3, 277, 1)
            custaray0(index).credact0 = Mid(buffer3, 278, 15)
            custaray0(index).taxnum0 = Mid(buffer3, 293, 14)
            custaray0(index).serday0 = Mid(buffer3, 307, 3)
            custaray0(index).email0 = Mid(buffer3, 310, 48)
            custaray0(index).LINK0 = Mid(buffer3, 358, 5)
            custaray0(index).add2Tag0 = Mid(buffer3, 363, 1)
            custaray0(index).Dadd0 = Mid(buffer3, 364, 40)
            custaray0(index).Dcity0 = Mid(buffer3, 404, 30)
            custaray0(index).Dpost0 = Mid(buffer3, 434, 8)

            custaray0(index).locktag0 = Mid(buffer3, 442, 1)
            custaray0(index).doc0 = Mid(buffer3, 443, 1)
            custaray0(index).ccat0 = Mid(buffer3, 444, 3)
            custaray0(index).ActToPay0 = Mid(buffer3, 447, 1)
            custaray0(index).ActType0 = Mid(buffer3, 448, 1)
            custaray0(index).spare0 = Mid(buffer3, 449, 15)
            ' chTag0 is not read from the file; every loaded customer starts with it blank.
            custaray0(index).chTag0 = " "
        Next
        ' Slot 1 is rebuilt as the cash customer and saved to record 1 of ANamedata.bw1 with
        ' saveone type 10, whatever openname was given.
        ClearcustRecord()
        custrec0.name0 = "*** Cash Customer ***" : custrec0.rate0 = "R" : custrec0.term0 = "5" : custrec0.md0 = "D"
        custrec0.pointYN0 = "0"
        custrec0.custnum0 = Trim(Format(1, "00000"))
        custaray0(1) = custrec0
        linein0 = Nothing
        custfile0.Close()
        Call saveone("ANamedata.bw1", 0, 1, 10, custln)
        Exit Sub

        ' ---------------------------------------------------------------------------------------------------------------------------
on_error_1:
        ' ---------------------------------------------------------------------------------------------------------------------------
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            error0 = error0 + 1
            If error0 = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File Locked") = MsgBoxResult.Retry Then
                    error0 = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        ' Both the stream and file number 2 are released here, since the error may come from
        ' either phase of the load.
        linein0 = Nothing
        If custfile0 IsNot Nothing Then
            custfile0.Close()
        End If
        FileClose(2)
        MsgBox(openname & Str(I) & " Record could not be loaded " & Err.Description)
        endi = 0
        Exit Sub
    End Sub

End Module
