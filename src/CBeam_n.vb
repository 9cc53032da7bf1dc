' Reads beam records from the XML file named by XmlFileName and writes each complete one to FilWrk
' as a fixed-stride binary record. It follows the same reset, parse and write cycle as CBeamF.
' beam_n_200 calls ext_def once, then for each Record element calls beam_n_init, beam_n_201 and,
' when parsing reaches the record's end tag, beam_n_170 with the running count as the record
' number. beam_n_201 keeps a PlaceID state that routes per-place values into separate slots of
' datf1, datf2 and dati.
Imports System.Xml

Public Class CBeam_n
    Private Const EPS As Single = 0.001, EPP As Single = 0.0001
    ''' <summary>
    ''' Dn, Sn and Rn are the current upper indexes. DnOld, SnOld and RnOld bound the leading part
    ''' of the layout that beam_n_170 writes first, and the higher indexes are appended at the end
    ''' of the record.
    ''' </summary>
    Private Const Dn As Integer = 22, Sn As Integer = 12, Rn As Integer = 62
    Private Const DnOld As Integer = 15, SnOld As Integer = 10, RnOld As Integer = 55, DATA_BYTE_OLD As Integer = 505
    ''' <summary>
    ''' Record stride: record n is placed at (n - 1) * 535 + 1, so record 2 starts at byte 536.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 535
    Private Const MAX_SHAPE As Integer = 5
    ''' <summary>
    ''' Maps a position 0 to 5 to a shape value from get_stl_memb, and beam_n_201 stores the
    ''' position; for example, shape 9 is stored as 4. MAX_SHAPE is this array's last index.
    ''' </summary>
    Private DATA_TO_SNUM() As Integer = {0, 1, 2, 3, 9, 15}
    Public Function beam_n_200() As Integer
        Dim datf1(Dn) As Single, datf2(2, 7) As Single, dati(Sn) As Integer, opt(7) As Integer
        Dim reader As XmlTextReader
        Dim resf(Rn) As Single, resi(5) As Integer, title As String
        Dim read_count As Integer
        read_count = 0
        reader = New XmlTextReader(XmlFileName)
        reader.XmlResolver = Nothing
        ext_def()
        Try
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        beam_n_init(datf1, datf2, dati, opt, resf, resi, title)
                        If beam_n_201(datf1, datf2, dati, opt, resf, resi, title, reader) > 0 Then
                            read_count = read_count + 1
                            beam_n_170(datf1, datf2, dati, opt, resf, resi, title, read_count, FUNC_OK)
                        End If
                    End If
                End If
            End While
        Catch
            ' Any escaping exception, including an XML error rethrown by beam_n_201, yields 0 and
            ' closes file number 1.
            read_count = 0
            FileClose(1)
        End Try
        reader.Close()
        Return read_count
    End Function
    Private Function beam_n_201( _
    ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati() As Integer, _
    ByRef opt() As Integer, ByRef resf() As Single, ByRef resi() As Integer, _
    ByRef title As String, ByRef reader As XmlTextReader) As Integer
        Dim curr_name As String, value As String
        Dim place As String, PlaceID As Integer
        Dim i As Integer, sizes(7) As Single, shape As Integer, size_count As Integer

        Try
            ' PlaceID is -1 outside any Place element, and per-place values are ignored while it
            ' is -1.
            PlaceID = -1
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    curr_name = reader.Name
                    ' Some values come from attributes on the start tag; 継手部の断面欠損 supplies both an
                    ' attribute, into datf1(16), and text, into opt(4).
                    Select Case curr_name
                        Case "鉄骨材料-端部"
                            opt(0) = GetIntAttr(reader, "ID")
                        Case "鉄骨材料-中央"
                            opt(5) = GetIntAttr(reader, "ID")
                        Case "短期扱い"
                            opt(7) = GetIntAttr(reader, "ID")
                        Case "継手部の断面欠損"
                            datf1(16) = GetFloatAttr(reader, "穴径")
                        Case "Place"
                            place = GetStrAttr(reader, "Name")
                            Select Case place
                                Case "左端"
                                    PlaceID = 0
                                Case "中央"
                                    PlaceID = 1
                                Case "右端"
                                    PlaceID = 2
                                Case Else
                                    ' An unrecognised place Name leaves PlaceID at -1, so that
                                    ' Place's values are dropped.
                                    PlaceID = -1
                            End Select
                    End Select
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    value = reader.Value
                    Select Case curr_name
                        Case "Name"
                            title = value
                        Case "L"
                            datf1(0) = str_to_float(value)
                        Case "継手長-左"
                            datf1(1) = str_to_float(value)
                        Case "継手長-右"
                            datf1(2) = str_to_float(value)
                        Case "ウェブの有効率-端部"
                            datf1(14) = str_to_float(value)
                        Case "ウェブの有効率-継手部"
                            datf1(15) = str_to_float(value)
                        Case "継手部の断面欠損"
                            opt(4) = get_list_index(value, blt_c, 4)
                        Case "軸力"
                            datf1(17) = str_to_float(value)
                        Case "部材"
                            If PlaceID <> -1 Then
                                get_stl_memb(value, shape, size_count, sizes, 0)
                                ' dati(0..2) hold the shape index and dati(3..5) hold size_count,
                                ' one per place: left end, centre, right end.
                                dati(PlaceID + 3) = size_count
                                ' If shape matches no entry, dati(PlaceID) keeps its earlier
                                ' value, which is 0 after beam_n_init.
                                For i = 0 To MAX_SHAPE
                                    If shape = DATA_TO_SNUM(i) Then
                                        dati(PlaceID) = i
                                        Exit For
                                    End If
                                Next
                                ' Row PlaceID of datf2 receives all eight entries of sizes.
                                For i = 0 To 7
                                    datf2(PlaceID, i) = sizes(i)
                                Next
                            End If
                        Case "ML"
                            If PlaceID <> -1 Then
                                ' ML goes to datf1(6), (7) or (8) for left end, centre and right
                                ' end; lb uses datf1(3) to (5) the same way.
                                datf1(6 + PlaceID) = str_to_float(value)
                            End If
                        Case "ME"
                            ' ME and QL are kept only for the two ends: left goes to datf1(9) or
                            ' (11), right to datf1(10) or (12), and a centre value is ignored.
                            If PlaceID = 0 Then
                                datf1(9) = str_to_float(value)
                            ElseIf PlaceID = 2 Then
                                datf1(10) = str_to_float(value)
                            End If
                        Case "QL"
                            If PlaceID = 0 Then
                                datf1(11) = str_to_float(value)
                            ElseIf PlaceID = 2 Then
                                datf1(12) = str_to_float(value)
                            End If
                        Case "lb"
                            If PlaceID <> -1 Then
                                datf1(3 + PlaceID) = str_to_float(value)
                            End If
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    Select Case reader.Name
                        Case "Place"
                            ' Resetting here stops later values outside any Place from being filed
                            ' under the last one.
                            PlaceID = -1
                        Case "Record"
                            ' Only this return marks the record complete; beam_n_200 writes the
                            ' record only when the result is above 0.
                            Return FUNC_OK
                    End Select
                End If
            End While
        Catch ex As XmlException
            ' XML errors go up to beam_n_200 and end the whole read; any other error drops just
            ' this record.
            Throw
        Catch
            Return FUNC_NG
        End Try
        ' Not reached by a document that ends before the record closes: the reader throws an XML
        ' error, which is passed on.
        Return 0
    End Function
    ''' <summary>
    ''' Unlike the CBeamF version, it fills no bar tables and leaves datsize_old unchanged; it sets
    ''' datsize for beam_n_170's offsets and calls stl_def.
    ''' </summary>
    Private Sub ext_def()

        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        '新規、応力引き当て追加
        stl_def()
    End Sub
    ''' <summary>
    ''' After the title, writes datf1(0..15), the 3 by 8 datf2 grid, resf(0..55) and datf1(16) as 97
    ''' Singles. Then come dati(0..10), resi and five opt values as 22 Shorts, and finally 13 tail
    ''' Singles: 484 bytes of the 535-byte stride.
    ''' </summary>
    Private Function beam_n_170( _
    ByVal datf1() As Single, ByVal datf2(,) As Single, _
    ByVal dati() As Integer, ByVal opt() As Integer, _
    ByVal resf() As Single, ByVal resi() As Integer, _
    ByVal title As String, ByVal n As Integer, _
    Optional ByVal flag As Integer = FUNC_NG) As Integer

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        Dim sdata As Short, i As Integer
        title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To DnOld
            FilePut(1, datf1(i))
        Next
        ' Row 0 (left end) is written first, then the centre row, then the right end, each with
        ' eight values.
        For i = 0 To 2
            For j As Integer = 0 To 7
                FilePut(1, datf2(i, j))
            Next
        Next
        For i = 0 To RnOld
            FilePut(1, resf(i))
        Next
        FilePut(1, datf1(16))

        ' dati(11) and dati(12) are not written here; they go into the packed value below.
        For i = 0 To SnOld
            sdata = dati(i)
            FilePut(1, sdata)
        Next

        For i = 0 To 5
            sdata = resi(i)
            FilePut(1, sdata)
        Next

        ' Packs two values into one Short: opt(5) = 1 and opt(0) = 3 give 10 * 2 + 3 = 23.
        sdata = 10 * (opt(5) + 1) + opt(0)
        FilePut(1, sdata)
        For i = 1 To 2
            sdata = opt(i)
            FilePut(1, sdata)
        Next
        sdata = opt(4)
        FilePut(1, sdata)
        ' Decimal packing, from units up: opt(3), dati(11), dati(12), opt(7), opt(6). For example,
        ' opt(7) = 1 and dati(11) = 2 with the rest 0 give 1020. Each part must be 0 to 9 to be
        ' separable, and the total must not exceed 32767.
        sdata = opt(3) + 10 * dati(11) + 100 * dati(12) + _
            1000 * opt(7) + 10000 * opt(6)
        FilePut(1, sdata)

        ' Fields beyond the old bounds are appended in descending index order: datf1 from 22 to
        ' 17, then resf from 62 to 56.
        For i = Dn To 17 Step -1
            FilePut(1, datf1(i))
        Next
        For i = Rn To 56 Step -1
            FilePut(1, resf(i))
        Next

        FileClose(1)
        beam_n_170 = FUNC_OK
    End Function
    ''' <summary>
    ''' Resets the working arrays for one record; these defaults are written whenever the record
    ''' lacks the matching value.
    ''' </summary>
    Private Sub beam_n_init( _
    ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati() As Integer, ByRef opt() As Integer, _
    ByRef resf() As Single, ByRef resi() As Integer, ByRef title As String)
        Dim i As Integer, j As Integer
        For i = 0 To Dn
            datf1(i) = 0
        Next
        datf1(13) = 1
        datf1(14) = 1
        datf1(15) = 1
        datf1(16) = 2
        For i = 0 To 2
            For j = 0 To 7
                datf2(i, j) = 0
            Next
        Next

        For i = 0 To Sn
            dati(i) = 0
        Next

        For i = 0 To 7
            opt(i) = 0
        Next
        '長期
        opt(2) = 1
        ' opt(4) stays 2 unless a 継手部の断面欠損 element has text.
        opt(4) = 2
        For i = 0 To Rn
            resf(i) = 0
        Next
        For i = 0 To 5
            ' resi starts at -1, not 0, and beam_n_170 writes its six entries as they are.
            resi(i) = -1
        Next
        title = ""
    End Sub
End Class
