''' <summary>
''' Converts the column records of an XML file into fixed-size binary records in a work file, one
''' per "Record" element. col_200 walks the reader and, for each record, calls col_init to reset the
''' arrays to defaults, col_201 to fill them from the record's elements and text, and col_170 to
''' write them at slot counter. The arrays belong to col_200 and are reused from record to record,
''' so col_init has to run before every col_201. ext_def fills the shared bar tables, calls stl_def
''' and stl_def_add, and sets datsize, so it has to run before any record is parsed or written. An
''' exception that reaches col_200 ends the run with a count of 0.
''' </summary>
Public Class CColSR

    ''' <summary>
    ''' Per-axis stride of datf1: X values sit at 0 to 13 and Y values at 14 to 27, so "ML" under
    ''' Place Y goes to 5 + 14 = 19.
    ''' </summary>
    Const Dn1 As Integer = 14
    ''' <summary>
    ''' Last datf1 index; indices 28 to 37 are shared by both axes, and col_170 writes them ahead of
    ''' 0 to 27.
    ''' </summary>
    Const Dn1max As Integer = 37
    ''' <summary>
    ''' Last index of the two per-axis datf1 blocks, 2 × Dn1 − 1.
    ''' </summary>
    Const Dn1maxOld As Integer = 27
    ''' <summary>
    ''' Per-axis stride of dati1: X uses 0 to 5 and Y uses 6 to 11, which ends at Sn1max.
    ''' </summary>
    Const Sn1 As Integer = 6
    Const Sn1max As Integer = 11
    Const Sn2 As Integer = 5
    Const Optmax As Integer = 15
    Const Rn As Integer = 35
    Const DATA_BYTE_OLD As Integer = 619
    ''' <summary>
    ''' Goes into datsize, which spaces the records in the work file; the old size goes into
    ''' datsize_old.
    ''' </summary>
    Const DATA_BYTE As Integer = 649

    Const UNT1 As Single = 0.001
    Const UNT2 As Single = 0.00001

    ''' <summary>
    ''' Returns the number of records written. Slots are numbered from 1 in document order, and a
    ''' record that col_201 rejects takes no slot, so the records after it close up behind it.
    ''' </summary>
    Function col_200() As Integer
        Dim dati1(Sn1max) As Integer
        Dim dati2(Sn2) As Integer
        Dim datf1(Dn1max) As Single
        Dim datf2(1, 7) As Single
        Dim opt(Optmax) As Integer
        Dim resf(1, Rn) As Single

        Dim ud(1) As Integer

        Dim kei_mat() As Integer
        Dim counter As Integer
        Dim title As String

        ' Eleven entries, 0 to 10, matching the eleven shorts that col_170 writes.
        ReDim kei_mat(10)
        counter = 0

        Dim reader As System.Xml.XmlTextReader = New System.Xml.XmlTextReader(XmlFileName)
        ' Must come first, because bar_d_c is handed to the bar parsers and datsize is needed by
        ' col_170.
        ext_def()
        get_kei_mat(kei_mat)

        Try
            While reader.Read()
                If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                    If (reader.Name = "Record") Then
                        ' Without this reset, a field missing from one record would keep the
                        ' previous record's value, since the arrays persist across iterations.
                        col_init(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat)
                        If col_201(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, reader) > 0 Then
                            counter = counter + 1

                            ' counter is already incremented, so the first record goes to slot 1,
                            ' which starts at byte 1.
                            col_170(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, counter, 1)
                        End If
                    End If
                End If
            End While

        Catch
            ' Any failure discards the whole count, whether it is an XmlException rethrown by
            ' col_201 or an overflow in col_170's Short conversion; FileClose(1) releases the work
            ' file if the failure came during a write.
            counter = 0
            FileClose(1)
        End Try

        reader.Close()

        col_200 = counter
    End Function

    ''' <summary>
    ''' Reads the children of one "Record" up to its end tag. Returns 1 when the end tag is reached,
    ''' passes an XML error on, and returns 0 on any other exception.
    ''' </summary>
    Private Function col_201(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As System.Xml.XmlTextReader) As Integer

        Dim tagname As String
        Dim tmpval As String
        Dim n As Integer
        Dim child As Integer
        Dim tmpI As Integer
        Dim dati3() As Integer
        Dim tmpInt As Integer
        Dim datf5(7) As Single

        ReDim dati3(1)
        ' Selects the axis block: 0 inside Place X, 1 inside Place Y, −1 elsewhere. Every axis
        ' field below is skipped while it is −1.
        child = -1
        ' Per-axis steel code, with −1 meaning no steel was seen; it decides opt(4) at the
        ' record's end tag.
        dati3(0) = -1
        dati3(1) = -1

        Try
            While reader.Read()
                If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                    tagname = reader.Name
                    Select Case tagname
                        Case "形状"
                            ' 形状, 鉄骨材料 and フープ筋材料 apply to the whole record and are stored
                            ' whatever child is.
                            opt(0) = GetIntAttr(reader, "ID")
                        Case "Place"
                            tmpval = GetStrAttr(reader, "Name")
                            If tmpval = "X" Then
                                child = 0
                            ElseIf tmpval = "Y" Then
                                child = 1
                            Else
                                child = -1
                            End If

                        ' Element form of 鉄骨: the ID is stored here, and the text handler below
                        ' uses it to choose how the member data is kept.
                        Case "鉄骨"
                            If child <> -1 Then
                                dati3(child) = GetIntAttr(reader, "ID")
                            End If
                        Case "短期rQdの計算"
                            If child <> -1 Then
                                ' Per-axis dati1 offsets: 3 holds Method, 4 the top Status and 5
                                ' the bottom Status; under Place Y, Method goes to 6 + 3 = 9.
                                dati1(child * Sn1 + 3) = GetIntAttr(reader, "Method")
                            End If
                        ' The Status is read here, before the element's text arrives, and it gates
                        ' whether that text is stored.
                        Case "rMy-柱頭"
                            If child <> -1 Then
                                dati1(child * Sn1 + 4) = GetIntAttr(reader, "Status")
                            End If
                        Case "rMy-柱脚"
                            If child <> -1 Then
                                dati1(child * Sn1 + 5) = GetIntAttr(reader, "Status")
                            End If
                        Case "鉄骨材料"
                            opt(5) = GetIntAttr(reader, "ID")
                        Case "フープ筋材料"
                            datf1(29) = GetFloatAttr(reader, "かぶり厚")
                    End Select
                ElseIf (reader.NodeType = System.Xml.XmlNodeType.Text) Then
                    tmpval = reader.Value
                    ' Text is matched by tagname, the name of the most recent start tag. End tags do
                    ' not clear it.
                    Select Case tagname
                        Case "Name"
                            title = tmpval
                        Case "B"
                            If child <> -1 Then
                                ' Per-axis datf1 offsets: 0 B, 1 D, 3 NL, 4 NE, 5 ML, 6 ME, 7 QL,
                                ' 8 QE, 9 and 10 rMy top and bottom, 11 hd, 12 n, 13 Lf; this
                                ' parser sets nothing at offset 2.
                                datf1(child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "D"
                            If child <> -1 Then
                                datf1(child * Dn1 + 1) = str_to_float(tmpval)
                            End If

                        Case "主筋"
                            ' opt(6) has no axis offset, so X and Y pass the same slot, while the
                            ' dati1 slot is per axis at offset 0.
                            If child <> -1 Then Call get_bar_data1(tmpval, bar_d_c, 10, dati1(child * Sn1), tmpI, opt(6))

                        Case "HOOP"
                            ' The per-axis dati1 slots are at offsets 1 and 2, while opt(7) is
                            ' shared by both axes.
                            If child <> -1 Then Call get_bar_data2(tmpval, bar_d_c, 10, dati1(child * Sn1 + 1), opt(7), dati1(child * Sn1 + 2))
                        Case "鉄骨"
                            If child <> -1 And tmpval <> "" Then

                                ' The results are read back from tmpInt, tmpI and datf5.
                                Call get_stl_memb(tmpval, tmpInt, tmpI, datf5, 0)

                                ' An ID below 6 takes the full path. tmpI goes to dati2(2 +
                                ' child), tmpInt capped at 3 goes to dati2(child), all eight
                                ' values go to row child of datf2, and dati3 becomes tmpInt, with
                                ' 16 mapped to 5. For example, tmpInt 16 gives dati2(child) = 3
                                ' and dati3(child) = 5.
                                If dati3(child) < 6 Then
                                    dati2(2 + child) = tmpI
                                    If tmpInt < 3 Then
                                        dati2(child) = tmpInt
                                    Else
                                        dati2(child) = 3
                                    End If

                                    For n = 0 To 7
                                        datf2(child, n) = datf5(n)
                                    Next

                                    If tmpInt = 16 Then
                                        dati3(child) = 5
                                    Else
                                        dati3(child) = tmpInt
                                    End If

                                Else
                                    ' An ID of 6 or more stays in dati3, and only datf5(0) to
                                    ' datf5(3) are copied, into row 0 whichever axis is open.
                                    For n = 0 To 3
                                        datf2(0, n) = datf5(n)
                                    Next
                                End If

                            End If

                        Case "NL"
                            If child <> -1 Then
                                datf1(3 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "ML"
                            If child <> -1 Then
                                datf1(5 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "QL"
                            If child <> -1 Then
                                datf1(7 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "NE"
                            If child <> -1 Then
                                datf1(4 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "ME"
                            If child <> -1 Then
                                datf1(6 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "QE"
                            If child <> -1 Then
                                datf1(8 + child * Dn1) = str_to_float(tmpval)
                            End If
                        Case "Lf"
                            If child <> -1 Then
                                datf1(13 + child * Dn1) = str_to_float(tmpval)
                            End If
                        Case "hd"
                            If child <> -1 Then
                                datf1(11 + child * Dn1) = str_to_float(tmpval)
                            End If

                        Case "rMy-柱頭"
                            If child <> -1 Then
                                ' Stored only when the matching Status is 1, otherwise the slot
                                ' keeps col_init's 0. For example, Place Y with Status 1 writes
                                ' datf1(9 + 14) = datf1(23).
                                If dati1(child * Sn1 + 4) = 1 Then
                                    datf1(9 + child * Dn1) = str_to_float(tmpval)
                                End If

                            End If

                        Case "rMy-柱脚"
                            If child <> -1 Then
                                If dati1(child * Sn1 + 5) = 1 Then
                                    datf1(10 + child * Dn1) = str_to_float(tmpval)
                                End If
                            End If
                        Case "n"
                            If child <> -1 Then
                                datf1(12 + child * Dn1) = str_to_float(tmpval)
                            End If
                        Case "コンクリート材料"
                            ' Not gated by child. datf1(28) keeps col_init's 21.0 unless this call
                            ' changes it.
                            Call get_concrete_data(tmpval, opt(8), datf1(28))
                        Case "ウェブの有効率"
                            datf1(31) = str_to_float(tmpval)
                    End Select
                ElseIf (reader.NodeType = System.Xml.XmlNodeType.EndElement) Then
                    Select Case reader.Name
                        Case "Place"
                            ' Closing Place closes the axis, so axis fields that come later
                            ' outside a Place are ignored.
                            child = -1
                        Case "Record"
                            ' opt(4) is picked in priority order. A 6, 7, 8 or 9 on either axis
                            ' gives 5, 6, 7 or 8; otherwise no X steel gives 4, no Y steel gives
                            ' 3, X code 5 gives 2 and Y code 5 gives 1; failing all of these,
                            ' opt(4) stays 0. For example, dati3 = (5, −1) gives 3, because the −1
                            ' test on Y comes before the test for 5 on X.
                            If dati3(0) = 6 Or dati3(1) = 6 Then
                                opt(4) = 5
                            ElseIf dati3(0) = 7 Or dati3(1) = 7 Then
                                opt(4) = 6
                            ElseIf dati3(0) = 8 Or dati3(1) = 8 Then
                                opt(4) = 7
                            ElseIf dati3(0) = 9 Or dati3(1) = 9 Then
                                opt(4) = 8
                            ElseIf dati3(0) = -1 Then
                                opt(4) = 4
                            ElseIf dati3(1) = -1 Then
                                opt(4) = 3
                            ElseIf dati3(0) = 5 Then
                                opt(4) = 2
                            ElseIf dati3(1) = 5 Then
                                opt(4) = 1
                            End If

                            col_201 = 1

                            Exit Function
                    End Select
                End If
            End While
        Catch ex As System.Xml.XmlException
            Throw
        Catch

            col_201 = 0

            Exit Function
        End Try

        ' Reached when the input ends before the Record end tag, so a truncated record is never
        ' written.
        col_201 = 0

    End Function

    ''' <summary>
    ''' Fills module-level tables shared by the parsers and the writer. The counter set here is not
    ''' col_200's local counter.
    ''' </summary>
    Private Sub ext_def()
        bar_m_c(0) = "SD295"
        bar_m_c(1) = "SD345"
        bar_m_c(2) = "SD390"

        bar_d_c(0) = "D10"
        bar_d_c(1) = "D13"
        bar_d_c(2) = "D16"
        bar_d_c(3) = "D19"
        bar_d_c(4) = "D22"
        bar_d_c(5) = "D25"
        bar_d_c(6) = "D29"
        bar_d_c(7) = "D32"
        bar_d_c(8) = "D35"
        bar_d_c(9) = "D38"
        bar_d_c(10) = "D41"

        ' bar_at is index-parallel to bar_d_c: entry k belongs to bar_d_c(k).
        bar_at(0) = 0.71
        bar_at(1) = 1.27
        bar_at(2) = 1.99
        bar_at(3) = 2.87
        bar_at(4) = 3.87
        bar_at(5) = 5.07
        bar_at(6) = 6.42
        bar_at(7) = 7.94
        bar_at(8) = 9.57
        bar_at(9) = 11.4
        bar_at(10) = 13.4

        stl_def()
        stl_def_add()

        con_use = 21.0
        con_g = 24.0
        con_mat = 0

        counter = 0
        current = 0
        mode = 0
        t_count = 0

        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

    ''' <summary>
    ''' Opens FilWrk as file 1 for each record and closes it before returning, so file 1 must be
    ''' free when this is called.
    ''' </summary>
    Private Function col_170(ByVal datf1() As Single, ByVal datf2(,) As Single, ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf(,) As Single, ByVal opt() As Integer, ByVal ud() As Integer, ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim wd2 As Short
        Dim j As Integer

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        ' Slot n begins at byte (n − 1) × datsize + 1, so n = 3 starts at 2 × 649 + 1 = 1299. The
        ' FilePut calls below pass no position and continue from wherever the file pointer is
        ' left.
        Call title_fil(title, 0, (n - 1) * datsize + 1)

        ' The shared fields are written first, 37 down to 28, and then the two axis blocks 0 to
        ' 27; anything that reads this file must follow the same order.
        For i = Dn1max To Dn1maxOld + 1 Step -1
            FilePut(1, datf1(i))
        Next

        For i = 0 To Dn1maxOld
            FilePut(1, datf1(i))
        Next

        ' After the title, the record holds 38 + 16 + 72 singles (504 bytes) and then 47 shorts
        ' (94 bytes), 598 bytes in all.
        For i = 0 To 1
            For j = 0 To 7
                FilePut(1, datf2(i, j))
            Next
        Next

        For i = 0 To 1
            For j = 0 To Rn
                FilePut(1, resf(i, j))
            Next
        Next

        For i = 0 To Sn1max
            ' Converting to Short throws OverflowException for values outside −32768 to 32767, and
            ' col_200 turns that into a count of 0.
            wd2 = dati1(i)
            FilePut(1, wd2)
        Next

        For i = 0 To Sn2
            wd2 = dati2(i)
            FilePut(1, wd2)
        Next

        For i = 0 To Optmax
            wd2 = opt(i)
            FilePut(1, wd2)
        Next

        For i = 0 To 1
            wd2 = ud(i)
            FilePut(1, wd2)
        Next

        For i = 0 To 10
            wd2 = kei_mat(i)
            FilePut(1, wd2)
        Next

        FileClose(1)

        col_170 = 1

    End Function

    ''' <summary>
    ''' ud and kei_mat are not touched here, so kei_mat keeps what get_kei_mat loaded and is written
    ''' unchanged with every record.
    ''' </summary>
    Private Sub col_init(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, ByRef kei_mat() As Integer)
        Dim i As Integer
        Dim j As Integer

        'データ部
        For i = 0 To Dn1maxOld
            ' Offset 12 of each axis block, indices 12 and 26, defaults to 2; this is the slot
            ' that the "n" text overwrites.
            If i Mod Dn1 = 12 Then
                datf1(i) = 2
            Else
                datf1(i) = 0
            End If
        Next
        ' Indices 28 to 31 get their own defaults, while 32 to 37 are not reset here.
        datf1(28) = 21.0
        datf1(29) = 40.0
        datf1(30) = 1.0
        datf1(31) = 1.0

        'データ部（ INTEGER )
        For i = 0 To Sn1max
            ' Per axis, offsets 0 and 1 default to 2, offset 2 to 100 and offsets 3 to 5 to 0; for
            ' the Y axis, indices 6 and 7 get 2 and index 8 gets 100.
            If i Mod Sn1 < 2 Then
                dati1(i) = 2
            ElseIf i Mod Sn1 = 2 Then
                dati1(i) = 100
            Else
                dati1(i) = 0
            End If

        Next

        '柱強軸
        For i = 0 To 1
            For j = 0 To 7
                datf2(i, j) = 0
            Next
        Next

        'データ部　その２（ INTEGER )
        For i = 0 To Sn2
            dati2(i) = 0
        Next

        'オプション部
        For i = 0 To Optmax
            opt(i) = 0
        Next
        opt(1) = 1
        opt(2) = 1
        opt(6) = 4
        opt(9) = 1

        '結果部
        For i = 0 To 1
            For j = 0 To Rn
                resf(i, j) = 0
            Next
        Next

        title = ""

    End Sub

End Class
