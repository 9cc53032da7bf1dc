' Converts each Record element of the XML file named by XmlFileName into a fixed-size binary
' record in FilWrk, following the same pattern as CCol with a different field set. col_n_200 calls
' ext_def once. Then, for each Record, it resets the arrays with col_n_init, fills them in
' col_n_201 and writes them with col_n_170 at the running record number. Each array is written as
' a first section up to its Old bound, followed later by a tail of its higher indices in reverse
' order.
Imports System
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic

Public Class CCol_n

    Private Const EPS As Single = 0.001
    Private Const EPP As Single = 0.0001
    ''' <summary>
    ''' Dn, Sn and Rn are the top indices of datf1, dati and resf. DnOld, SnOld and RnOld end the
    ''' first section col_n_170 writes from each, and the rest goes to the tail.
    ''' </summary>
    Private Const Dn As Integer = 25
    Private Const Sn As Integer = 12
    Private Const Rn As Integer = 57
    Private Const DnOld As Integer = 21
    Private Const SnOld As Integer = 8
    Private Const RnOld As Integer = 53

    Private Const DATA_BYTE_OLD As Integer = 421
    Private Const DATA_BYTE As Integer = 451
    Private Const MAX_SHAPE As Integer = 7
    ''' <summary>
    ''' Maps a shape number from get_stl_memb to the index kept in dati(0), the position of the
    ''' first match; num 14 gives 5. A number not listed leaves dati(0) at 0.
    ''' </summary>
    Private DATA_TO_SNUM() As Integer = {0, 1, 2, 3, 13, 14, 9, 15}

    ''' <summary>
    ''' Returns the count of records written, or 0 when any exception escapes, including XML errors
    ''' from col_n_201 and Short overflow in col_n_170. File number 1 is then closed because
    ''' col_n_170 may have left it open.
    ''' </summary>
    Public Function col_n_200() As Integer

        Dim datf1(Dn) As Single
        Dim datf2(7) As Single
        Dim dati(Sn) As Integer
        Dim opt(4) As Integer
        Dim resf(Rn) As Single
        Dim resi(1) As Integer
        Dim title As String
        Dim counter As Integer
        Dim reader As Xml.XmlTextReader

        counter = 0

        reader = New Xml.XmlTextReader(XmlFileName)
        reader.XmlResolver = Nothing

        Call ext_def()

        Try

            While reader.Read
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Record" Then

                        Call col_n_init(datf1, datf2, dati, opt, resf, resi, title)

                        If col_n_201(datf1, datf2, dati, opt, resf, resi, title, reader) > 0 Then
                            counter += 1
                            col_n_170(datf1, datf2, dati, opt, resf, resi, title, counter, 1)
                        End If

                    End If

                End If

            End While

        Catch

            counter = 0
            FileClose(1)

        End Try

        reader.Close()

        col_n_200 = counter

    End Function

    ''' <summary>
    ''' Returns 1 at the closing Record tag. XML errors are passed on, and any other exception
    ''' returns 0 so the record is skipped. Text is routed by nname, the last element name seen.
    ''' Per-axis values add tpos from the enclosing Place (X 0, Y 1) to a base, so each X and Y pair
    ''' sits side by side: QE inside Place Y goes to datf1(18). They are dropped outside a Place
    ''' named X or Y, and 部材 is read only under X.
    ''' </summary>
    Private Function col_n_201(ByRef datf1() As Single, ByRef datf2() As Single, _
                                ByRef dati() As Integer, ByRef opt() As Integer, _
                                ByRef resf() As Single, ByRef resi() As Integer, _
                                ByRef title As String, ByRef reader As Xml.XmlTextReader) As Integer
        Dim i As Integer
        Dim num As Integer
        Dim typ As Integer
        Dim nname As String, xax As String, value As String
        Dim tpos As Integer = -1

        Try

            While reader.Read
                If reader.NodeType = Xml.XmlNodeType.Element Then

                    nname = reader.Name
                    Select Case nname
                        Case "充填コンクリート"
                            dati(2) = GetIntAttr(reader, "Status")
                        Case "鉄骨材料"
                            opt(0) = GetIntAttr(reader, "ID")
                        Case "短期扱い"
                            dati(10) = GetIntAttr(reader, "ID")
                        Case "二軸曲げ"
                            num = GetIntAttr(reader, "ID")
                            ' Inverted: ID 0 stores 1, and any other ID stores 0.
                            If num = 0 Then
                                dati(8) = 1
                            Else
                                dati(8) = 0
                            End If
                        Case "Place"
                            xax = GetStrAttr(reader, "Name")
                            If xax = "X" Then
                                tpos = 0
                            ElseIf xax = "Y" Then
                                tpos = 1
                            Else
                                tpos = -1
                            End If
                        Case "部材"
                            ' num is scratch shared across cases. This Status decides dati(1),
                            ' again inverted, and the text of the same element later reuses num
                            ' for get_stl_memb.
                            num = GetIntAttr(reader, "Status")
                            If tpos = 0 Then
                                If num = 1 Then
                                    dati(1) = 0
                                Else
                                    dati(1) = 1
                                End If
                            End If

                    End Select
                ElseIf reader.NodeType = Xml.XmlNodeType.Text Then
                    value = reader.Value
                    Select Case nname
                        Case "Name"
                            title = value
                        Case "lkx"
                            datf1(0) = str_to_float(value)
                        Case "lky"
                            datf1(1) = str_to_float(value)
                        Case "lb"
                            datf1(2) = str_to_float(value)
                        Case "充填コンクリート"
                            ' Empty text keeps datf1(19) at its default of 21. num is passed here
                            ' but not read afterwards in this case; dati(2) holds the Status
                            ' attribute instead.
                            If value <> "" Then
                                Call get_concrete_data(value, num, datf1(19))
                            End If
                        Case "鉄骨材料"
                            ' The text is read after the start tag, so it overrides the ID
                            ' attribute. STKR400 and STK400 give 0, STKR490 and STK490 give 2, and
                            ' any other name keeps the attribute's value.
                            If value = "STKR400" Then
                                opt(0) = 0
                            ElseIf value = "STKR490" Then
                                opt(0) = 2
                            ElseIf value = "STK400" Then
                                opt(0) = 0
                            ElseIf value = "STK490" Then
                                opt(0) = 2
                            End If
                        Case "ウェブの有効率"
                            ' datf1(21) is the last single of the lower block written by
                            ' col_n_170.
                            datf1(21) = str_to_float(value)
                        Case "冷間成形角形鋼管の地震時応力割増率"
                            datf1(22) = str_to_float(value)
                        Case "l1"
                            dati(5) = str_to_int(value, 0)
                        Case "t"
                            dati(6) = str_to_int(value, 0)
                        Case "部材"
                            If tpos = 0 Then
                                Call get_stl_memb(value, num, typ, datf2, 0)
                                For i = 0 To MAX_SHAPE
                                    If num = DATA_TO_SNUM(i) Then
                                        dati(tpos) = i
                                        Exit For
                                    End If
                                Next i
                                dati(3) = typ
                            End If
                        Case "NL"
                            If tpos <> -1 Then
                                datf1(3 + tpos) = str_to_float(value)
                            End If
                        Case "NE"
                            If tpos <> -1 Then
                                datf1(5 + tpos) = str_to_float(value)
                            End If
                        Case "ML上"
                            If tpos <> -1 Then
                                datf1(7 + tpos) = str_to_float(value)
                            End If
                        Case "ML下"
                            If tpos <> -1 Then
                                datf1(9 + tpos) = str_to_float(value)
                            End If
                        Case "ME上"
                            If tpos <> -1 Then
                                datf1(11 + tpos) = str_to_float(value)
                            End If
                        Case "ME下"
                            If tpos <> -1 Then
                                datf1(13 + tpos) = str_to_float(value)
                            End If
                        Case "QL"
                            If tpos <> -1 Then
                                datf1(15 + tpos) = str_to_float(value)
                            End If
                        Case "QE"
                            If tpos <> -1 Then
                                datf1(17 + tpos) = str_to_float(value)
                            End If
                    End Select
                ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
                    Select Case reader.Name
                        Case "Place"
                            tpos = -1
                        Case "Record"
                            col_n_201 = 1
                            Exit Function
                    End Select
                End If
            End While

        Catch ex As Xml.XmlException
            Throw
        Catch

            col_n_201 = 0
            Exit Function

        End Try

        ' Not reached by input that ends before the closing Record tag: the reader throws an XML
        ' error, which is passed on.
        col_n_201 = 0

    End Function

    ''' <summary>
    ''' Resets shared counters and sets datsize, the stride col_n_170 uses to place records, then
    ''' runs stl_def and stl_def_add before any record is parsed.
    ''' </summary>
    Private Sub ext_def()

        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD
        stl_def()
        stl_def_add()

    End Sub

    ''' <summary>
    ''' Writes record n. title_fil gets the one-based offset (n - 1) * datsize + 1, so with datsize
    ''' 451 record 2 starts at 452, and the FilePut calls continue from the file's current position.
    ''' The body is 400 bytes: 22 Singles of datf1, 8 of datf2, 54 of resf, 9 Shorts of dati, 2 of
    ''' resi and opt(0). Then comes the tail of datf1 25 to 22, resf 57 to 54 and dati 12 to 9, four
    ''' values each.
    ''' </summary>
    Private Function col_n_170(ByVal datf1() As Single, ByVal datf2() As Single, _
                                ByVal dati() As Integer, _
                                ByVal opt() As Integer, _
                                ByVal resf() As Single, _
                                ByVal resi() As Integer, _
                                ByVal title As String, _
                                ByVal n As Integer, _
                                Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim p As Short

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To DnOld
            FilePut(1, datf1(i))
        Next i

        For i = 0 To 7
            FilePut(1, datf2(i))
        Next i

        For i = 0 To RnOld
            FilePut(1, resf(i))
        Next i

        For i = 0 To SnOld
            p = dati(i)
            FilePut(1, p)
        Next i

        For i = 0 To 1
            p = resi(i)
            FilePut(1, p)
        Next i

        p = opt(0)
        FilePut(1, p)

        For i = Dn To 22 Step -1
            FilePut(1, datf1(i))
        Next i

        For i = Rn To 54 Step -1
            FilePut(1, resf(i))
        Next i

        ' dati(10), the 短期扱い ID, is the third of these four Shorts.
        For i = Sn To 9 Step -1
            p = dati(i)
            FilePut(1, p)
        Next i

        FileClose(1)

        col_n_170 = 1

    End Function

    ''' <summary>
    ''' Sets per-record defaults. datf1(19) starts at 21 and datf1(20) to datf1(22) at 1, so
    ''' datf1(21) and datf1(22) are 1 when their elements are absent. The rest of datf1, datf2, dati
    ''' and resf starts at 0, and resi starts at -1, which col_n_170 writes as a Short -1.
    ''' </summary>
    Private Sub col_n_init(ByRef datf1() As Single, ByRef datf2() As Single, _
                                ByRef dati() As Integer, ByRef opt() As Integer, _
                                ByRef resf() As Single, ByRef resi() As Integer, _
                                ByRef title As String)

        Dim i As Integer

        For i = 0 To DnOld
            If i < 19 Then
                datf1(i) = 0
            ElseIf i = 19 Then
                datf1(i) = 21
            Else
                datf1(i) = 1
            End If
        Next i

        datf1(22) = 1

        For i = 23 To Dn
            datf1(i) = 0!
        Next i

        For i = 0 To 7
            datf2(i) = 0!
        Next i

        For i = 0 To Sn
            dati(i) = 0
        Next i

        For i = 0 To 4
            opt(i) = 0
        Next i
        opt(2) = 1
        opt(4) = 2

        For i = 0 To Rn
            resf(i) = 0!
        Next i

        For i = 0 To 1
            resi(i) = -1
        Next i

        title = ""

    End Sub

End Class
