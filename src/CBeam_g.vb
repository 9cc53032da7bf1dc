' Converts each Record of the XML file named by RC6Mod.XmlFileName into a binary record in
' RC6Mod.FilWrk, using the same pass as CBeam with a different array layout. beam_g_200 calls
' ext_def once; then, for every Record, it resets the arrays with beam_g_init, parses them with
' beam_g_201 and writes them with beam_g_170 only when the Record closed normally. datf1 holds
' scalar values, datf2 holds eight member values for each of three places, and dati holds shape
' indices and bar data. beam_g_170 packs several opt and dati values into decimal-digit Short
' fields.
Option Explicit On

Imports System.Xml
Public Class CBeam_g

    Private Const EPS As Single = 0.001
    Private Const EPP As Single = 0.0001
    ''' <summary>
    ''' Upper indices of datf1, dati and resf; beam_g_170 writes datf1 only through DnOld, then
    ''' datf1(17) on its own, and dati only through SnOld.
    ''' </summary>
    Private Const Dn As Integer = 17
    Private Const Sn As Integer = 17
    Private Const Rn As Integer = 54
    Private Const DnOld As Integer = 16
    Private Const SnOld As Integer = 15

    Private Const MAX_RESF As Integer = 26
    Private Const DATA_BYTE_OLD As Integer = 451
    ''' <summary>
    ''' Stored as RC6Mod.datsize (and DATA_BYTE_OLD as datsize_old); record n is addressed at (n -
    ''' 1) * 481 + 1, so record 2 begins at 482.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 481
    Private Const MAX_SHAPE As Integer = 4
    ''' <summary>
    ''' Index i maps to a shape number; beam_g_201 searches this list to turn a number from
    ''' get_stl_memb back into an index, so 15 becomes 4.
    ''' </summary>
    Private DATA_TO_SNUM() As Integer = _
                                {0, 1, 2, 3, 15}
    ''' <summary>
    ''' Bar size list given to get_bar_data1 for 鉄筋 text; ext_def fills it.
    ''' </summary>
    Private bar_c(5) As String

    ''' <summary>
    ''' Returns the number of Records written, or 0 when any exception escapes, including an
    ''' XmlException passed on by beam_g_201.
    ''' </summary>
    Public Function beam_g_200() As Integer
        Dim datf1(Dn) As Single
        ' datf2(place, k) holds eight values for each of the places 0..2.
        Dim datf2(2, 7) As Single
        Dim dati(Sn) As Integer
        Dim opt(6) As Integer
        Dim resf(Rn) As Single

        Dim counter As Integer

        Dim title As String = Nothing
        Dim reader As XmlTextReader

        counter = 0

        reader = New XmlTextReader(RC6Mod.XmlFileName)
        ext_def()

        Try
            ' ファイルの終わりまで Element ごとに読み取ります
            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then

                        ' Reset before every Record so that values from the previous Record do not
                        ' carry over.
                        beam_g_init(datf1, datf2, dati, opt, resf, _
                                    title)
                        If beam_g_201(datf1, datf2, dati, opt, resf, title, _
                                    reader) > 0 Then

                            ' Raised before the write, so the first accepted Record becomes record
                            ' 1.
                            counter = counter + 1
                            beam_g_170(datf1, datf2, dati, opt, resf, _
                                       title, counter, 1)
                        End If

                    End If
                End If
            Loop
        Catch
            ' On failure the count is discarded and file number 1, used by beam_g_170, is closed.
            counter = 0
            FileClose(1)
        End Try

        reader.Close()

        beam_g_200 = counter


    End Function

    ''' <summary>
    ''' Parses one Record up to its end tag. Returns 1 only at the closing Record tag; an XML
    ''' error is passed on, and any other exception returns 0.
    ''' </summary>
    Private Function beam_g_201(ByRef datf1() As Single, _
                        ByRef datf2(,) As Single, _
                        ByRef dati() As Integer, _
                        ByRef opt() As Integer, _
                        ByRef resf() As Single, _
                        ByRef title As String, _
                        ByRef reader As XmlTextReader) As Integer
        Dim tagname As String = Nothing
        Dim pos_name As String = Nothing
        Dim tmp_str1 As String = Nothing
        Dim tmp_str2 As String
        Dim n As Integer
        Dim n2 As Integer
        Dim id As Integer
        Dim pos As Integer
        Dim d_array(7) As Single

        Try
            ' pos is -1 outside a recognised Place, so per-place text found elsewhere is ignored.
            pos = -1
            Do While reader.Read()

                If reader.NodeType = XmlNodeType.Element Then
                    tagname = reader.Name
                    Select Case tagname
                        Case "鉄骨材料-端部"
                            ' Each steel material ID goes to its own opt slot; beam_g_170 later
                            ' packs opt(0) and opt(5) into one field.
                            opt(0) = RC6Mod.GetIntAttr(reader, "ID")
                        Case "鉄骨材料-中央"
                            opt(5) = RC6Mod.GetIntAttr(reader, "ID")
                        Case "短期扱い" ' tanki
                            opt(6) = RC6Mod.GetIntAttr(reader, "ID")
                        Case "継手部の断面欠損"
                            ' The same tag supplies a value from its attribute here and a list
                            ' index from its text further down.
                            datf1(17) = RC6Mod.GetFloatAttr(reader, "穴径")

                        Case "Place"
                            pos_name = RC6Mod.GetStrAttr(reader, "Name")
                            ' Place names map to fixed indices: 左端 to 0, 中央 to 1, 右端 to 2; any
                            ' other name gives -1.
                            If pos_name = "左端" Then
                                pos = 0
                            ElseIf pos_name = "中央" Then
                                pos = 1
                            ElseIf pos_name = "右端" Then
                                pos = 2
                            Else
                                pos = -1
                            End If
                    End Select
                ElseIf reader.NodeType = XmlNodeType.Text Then

                    ' Text is routed by the name of the most recent start tag, held in tagname.
                    tmp_str2 = reader.Value
                    Select Case tagname

                        Case "Name"
                            title = tmp_str2

                        Case "L"
                            datf1(0) = RC6Mod.str_to_float(tmp_str2)
                        Case "継手長-左"
                            datf1(1) = RC6Mod.str_to_float(tmp_str2)
                        Case "継手長-右"
                            datf1(2) = RC6Mod.str_to_float(tmp_str2)

                        Case "ウェブの有効率-端部"
                            datf1(14) = RC6Mod.str_to_float(tmp_str2)
                        Case "ウェブの有効率-継手部"
                            datf1(15) = RC6Mod.str_to_float(tmp_str2)
                        Case "継手部の断面欠損"
                            ' Stores the position that get_list_index finds for the text within
                            ' RC6Mod.blt_c; beam_g_init sets the default of 2.
                            opt(4) = RC6Mod.get_list_index(tmp_str2, _
                                                    RC6Mod.blt_c, 4)

                        Case "コンクリート材料"
                            ' n only receives get_concrete_data's first output here; it is not
                            ' kept, and n is reused as scratch further down.
                            RC6Mod.get_concrete_data(tmp_str2, n, datf1(16))

                        Case "B"
                            datf1(3) = RC6Mod.str_to_float(tmp_str2)
                        Case "t"
                            datf1(4) = RC6Mod.str_to_float(tmp_str2)
                        Case "td"
                            datf1(5) = RC6Mod.str_to_float(tmp_str2)

                        Case "鉄筋"
                            RC6Mod.get_bar_data1(tmp_str2, _
                                                 bar_c, 5, _
                                                 dati(12), n2, _
                                                 dati(11))
                        Case "鉄筋材料"
                            ' A material name not listed here leaves dati(14) at its reset value
                            ' of 0.
                            If tmp_str2 = "SD295" Then
                                dati(14) = 0
                            ElseIf tmp_str2 = "SD345" Then
                                dati(14) = 1
                            ElseIf tmp_str2 = "SD390" Then
                                dati(14) = 2
                            End If

                        Case "必要スタッド本数"
                            ' Splits at "-", with pos_name reused as scratch: its piece becomes
                            ' dati(15), and the rest is split at "φ" to give dati(13). Each step
                            ' runs only when its count is positive, so otherwise dati(13) keeps
                            ' the default of 16.
                            RC6Mod.get_sub_string(tmp_str2, "-", _
                                            pos_name, tmp_str1, n)
                            If n > 0 Then
                                dati(15) = RC6Mod.str_to_int(pos_name, 0)
                                tmp_str2 = tmp_str1
                                RC6Mod.get_sub_string(tmp_str2, "φ", _
                                                pos_name, tmp_str1, n2)
                                If n2 > 0 Then
                                    dati(13) = RC6Mod.str_to_int(pos_name, 0)
                                End If

                            End If

                        Case "部材"
                            If pos <> -1 Then

                                RC6Mod.get_stl_memb(tmp_str2, n, n2, _
                                                    d_array, 0)

                                ' The second output goes to dati(3 + pos), so places 0..2 use
                                ' dati(3)..dati(5), while dati(0)..dati(2) hold the shape index.
                                dati(3 + pos) = n2

                                ' DATA_TO_SNUM による
                                ' データに検索
                                For id = 0 To MAX_SHAPE
                                    ' When n matches no entry, dati(pos) keeps its previous value.
                                    If n = DATA_TO_SNUM(id) Then
                                        dati(pos) = id
                                        Exit For
                                    End If
                                Next

                                For id = 0 To 7
                                    datf2(pos, id) = d_array(id)
                                Next
                            End If

                        Case "ML"
                            ' ML is kept for all three places in datf1(6)..datf1(8); ME and QL are
                            ' kept only for the ends, the left end in 9 and 11 and the right end
                            ' in 10 and 12.
                            If pos <> -1 Then datf1(6 + pos) = RC6Mod.str_to_float(tmp_str2)
                        Case "ME"
                            If pos = 0 Then datf1(9) = RC6Mod.str_to_float(tmp_str2)
                            If pos = 2 Then datf1(10) = RC6Mod.str_to_float(tmp_str2)
                        Case "QL"
                            If pos = 0 Then datf1(11) = RC6Mod.str_to_float(tmp_str2)
                            If pos = 2 Then datf1(12) = RC6Mod.str_to_float(tmp_str2)
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then

                    If reader.Name = "Place" Then
                        ' Every Place end resets pos, so text between Places is not assigned to
                        ' any place.
                        pos = -1
                    ElseIf reader.Name = "Record" Then
                        ' Returns with the reader on the Record end tag, so beam_g_200's next Read
                        ' moves past this Record.
                        beam_g_201 = 1
                        Exit Function
                    End If
                End If
            Loop
        Catch ex As XmlException
            Throw
        Catch
            ' A non-XML exception returns 0; as with a Record left unterminated at end of input,
            ' that Record is not written.
            beam_g_201 = 0
            Exit Function
        End Try

        beam_g_201 = 0

    End Function

    ''' <summary>
    ''' Resets RC6Mod's shared counters, sets both record sizes, fills bar_c and calls
    ''' RC6Mod.stl_def, all before any Record is parsed.
    ''' </summary>
    Private Sub ext_def()

        RC6Mod.counter = 0
        RC6Mod.current = 0
        RC6Mod.mode = 0

        RC6Mod.t_count = 0
        RC6Mod.datsize = DATA_BYTE
        RC6Mod.datsize_old = DATA_BYTE_OLD

        bar_c(0) = "D10"
        bar_c(1) = "D13"
        bar_c(2) = "D16"
        bar_c(3) = "D19"
        bar_c(4) = "D22"
        bar_c(5) = "D25"

        RC6Mod.stl_def()

    End Sub
    ''' <param name="flag">0 現行フォーマット</param>
    Private Function beam_g_170(ByVal datf1() As Single, _
                                ByVal datf2(,) As Single, _
                                ByVal dati() As Integer, _
                                ByVal opt() As Integer, _
                                ByVal resf() As Single, _
                                ByVal title As String, _
                                ByVal n As Integer, _
                       Optional ByVal flag As Integer = 0) As Integer

        Dim tmp As Short
        Dim i As Integer, j As Integer

        ' File number 1 is opened and closed for each record, which is why beam_g_200's Catch
        ' closes that number.
        FileOpen(1, RC6Mod.FilWrk, OpenMode.Binary, OpenAccess.Write)
        ' The position passed is (n - 1) * datsize + 1; with datsize 481, record 3 gives 963.
        RC6Mod.title_fil(title, 0, (n - 1) * RC6Mod.datsize + 1)

        ' datf1
        For i = 0 To DnOld
            ' Writes datf1(0)..datf1(16) as 4-byte Singles; the order of the writes in this
            ' function defines the record layout.
            FilePut(1, datf1(i))
        Next

        ' datf2 : pos = 0,1,2
        For i = 0 To 2
            ' datf2 is written place by place: eight values for place 0, then place 1, then place
            ' 2.
            For j = 0 To 7
                FilePut(1, datf2(i, j))
            Next
        Next

        ' resf
        For i = 0 To Rn
            ' resf is written in full, indices 0 through Rn, which is 55 values.
            FilePut(1, resf(i))
        Next

        ' かぶり厚
        FilePut(1, datf1(17))

        ' dati
        For i = 0 To SnOld
            ' Each value is narrowed to a 2-byte Short; a value outside -32768..32767 raises
            ' OverflowException.
            tmp = dati(i)
            FilePut(1, tmp)
        Next

        ' Packs the two steel material IDs as 10 * (opt(5) + 1) + opt(0); for example, opt(5) = 2
        ' and opt(0) = 1 give 31, and opt(0) must stay within 0..9 to be separable.
        tmp = 10 * (opt(5) + 1) + opt(0)
        FilePut(1, tmp)

        ' opt(1) and opt(2) follow as separate Shorts, then opt(4).
        For i = 1 To 2
            tmp = opt(i)
            FilePut(1, tmp)
        Next

        ' opt
        tmp = opt(4)
        FilePut(1, tmp)

        ' Packs four decimal digits, opt(3), dati(16), dati(17) and opt(6), from lowest to
        ' highest; for example, opt(6) = 1 with the others 0 gives 1000, and the total must fit in
        ' a Short.
        tmp = opt(3) + 10 * dati(16) + 100 * dati(17) + 1000 * opt(6)
        FilePut(1, tmp)

        ' ファイルを閉じる
        FileClose(1)
        beam_g_170 = 1

    End Function

    Private Sub beam_g_init(ByRef datf1() As Single, _
                    ByRef datf2(,) As Single, _
                    ByRef dati() As Integer, _
                    ByRef opt() As Integer, _
                    ByRef resf() As Single, _
                    ByRef title As String)

        Dim i As Integer, j As Integer
        ' datf1(0)..(12) are cleared, (13)..(15) default to 1 and (16) to 21.0; the two web ratio
        ' tags overwrite 14 and 15 when present.
        For i = 0 To DnOld
            If i < 13 Then
                datf1(i) = 0
            ElseIf i < DnOld Then
                datf1(i) = 1
            ElseIf i = DnOld Then
                datf1(i) = 21.0
            End If
        Next

        ' かぶり厚
        datf1(17) = 2

        For i = 0 To 2
            For j = 0 To 7
                datf2(i, j) = 0
            Next
        Next

        For i = 0 To Sn
            dati(i) = 0
        Next
        ' dati(13) defaults to 16 and changes only when the stud text splits at φ.
        dati(13) = 16

        For i = 0 To 6
            opt(i) = 0
        Next
        ' Defaults that the parser may overwrite: opt(4) through 継手部の断面欠損 text; opt(2) stays 1
        ' because beam_g_201 never sets it.
        opt(2) = 1
        opt(4) = 2

        For i = 0 To Rn

            resf(i) = 0
        Next

        title = ""

    End Sub

End Class
