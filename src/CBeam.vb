' Converts each Record element of the XML file named by RC6Mod.XmlFileName into one fixed-size
' binary record in RC6Mod.FilWrk. beam_200 drives the pass: it fills the shared lookup tables with
' ext_def and reads the calculation settings once. Then, for every Record, it resets the working
' arrays with beam_init, fills them with beam_201 and, only when the Record closed normally,
' writes them with beam_170 as record number Counter. datf and dati hold three per-place blocks of
' Dn and Sn entries followed by record-wide extras, resf is written as three blocks of Rn, and
' beam_170 must emit everything in the exact byte order of the record layout.
Option Explicit On

Imports System.Xml

Public Class CBeam

    ''' <summary>
    ''' Per-place block sizes: a datf field sits at place * Dn + offset and a dati field at place *
    ''' Sn + offset, so QE (offset 6) of place 2 lands in datf(2 * 10 + 6) = datf(26).
    ''' </summary>
    Private Const Dn As Integer = 10
    Private Const Sn As Integer = 6
    Private Const Rn As Integer = 21

    ''' <summary>
    ''' Highest array indices; entries above the three per-place blocks (datf 30..37, dati 18..24,
    ''' resf 63..67) hold values shared by the whole record.
    ''' </summary>
    Private Const Dnmax As Integer = 37
    Private Const Snmax As Integer = 24
    Private Const Rnmax As Integer = 67

    Private Const DATA_BYTE_OLD As Integer = 549
    ''' <summary>
    ''' ext_def stores this as RC6Mod.datsize, which spaces the records: record n is addressed at (n
    ''' - 1) * 579 + 1, so record 2 begins at 580.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 579

    ''' <summary>
    ''' Returns the number of Records written, or 0 when any exception escapes the loop, including
    ''' an XmlException passed on by beam_201.
    ''' </summary>
    Public Function beam_200() As Integer

        Dim datf(Dnmax) As Single
        Dim dati(Snmax) As Integer
        Dim opt(9) As Integer
        Dim ud(2) As Integer

        Dim l_name As String = Nothing
        Dim r_name As String = Nothing

        Dim resf(Rnmax) As Single
        ' Filled once before the loop and reused for every record, because beam_init receives it
        ' but does not reset it.
        Dim Kei_Mat(10) As Integer

        Dim Counter As Integer = 0

        Dim title As String = Nothing

        ' XMLファイルの読み込み
        Dim reader As New XmlTextReader(RC6Mod.XmlFileName)

        ' 拡張定義
        ext_def()

        ' 計算条件の読み込み
        RC6Mod.get_kei_mat(Kei_Mat)

        ' An exception from parsing or from beam_170's file writes ends the whole pass.
        Try
            ' ファイルの終わりまで Element ごとに読み取ります
            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    ' Only Record start tags are handled here; beam_201 consumes the reader up to
                    ' the matching end tag, so this loop resumes after that Record.
                    If reader.Name = "Record" Then

                        ' Reset before every Record so that no value from the previous Record
                        ' carries into the next one.
                        beam_init(datf, dati, resf, opt, ud, _
                                title, l_name, r_name, Kei_Mat)

                        If beam_201(datf, dati, resf, opt, ud, _
                                title, l_name, r_name, Kei_Mat, reader) > 0 Then

                            ' Counter is raised before the write, so the first accepted Record is
                            ' written as record 1.
                            Counter = Counter + 1

                            beam_170(datf, dati, resf, opt, ud, _
                                title, l_name, r_name, Kei_Mat, Counter, 1)
                        End If

                    End If
                End If
            Loop
        Catch
            ' On failure the count is discarded and file number 1, the one beam_170 uses, is
            ' closed.
            Counter = 0
            FileClose(1)
        End Try

        ' ファイルを閉じます
        reader.Close()

        beam_200 = Counter

    End Function

    ''' <summary>
    ''' Reads from just after a Record start tag up to its end tag, filling the arrays. Returns 1
    ''' only when the closing Record tag is reached; an XML error is passed on, and any other
    ''' exception returns 0.
    ''' </summary>
    Private Function beam_201(ByRef datf() As Single, _
                        ByRef dati() As Integer, _
                        ByRef resf() As Single, _
                        ByRef opt() As Integer, _
                        ByRef ud() As Integer, _
                        ByRef title As String, _
                        ByRef l_name As String, _
                        ByRef r_name As String, _
                        ByRef kei_mat() As Integer, _
                        ByRef reader As XmlTextReader) As Integer

        Dim tagname As String = Nothing

        Dim id As Integer
        Dim index As Integer
        Dim value As String
        ' x_flg is 1 only between an X形配筋 start tag and its end tag; 主筋 text is used only while it
        ' is set.
        Dim x_flg As Integer = 0
        ' pos is the current place, 0..2, and -1 before the first Place; per-place text that
        ' arrives while it is -1 is dropped.
        Dim pos As Integer = -1

        Try
            ' ファイルの終わりまで Element ごとに読み取ります
            Do While reader.Read()

                If reader.NodeType = XmlNodeType.Element Then
                    tagname = reader.Name

                    If tagname = "X形配筋" Then
                        x_flg = 1
                    End If

                    Select Case tagname

                        ' The ID is inverted into a flag: ID 0 sets opt(7) to 1, and any other ID
                        ' sets it to 0.
                        Case "短期応力"
                            id = RC6Mod.GetIntAttr(reader, "ID")
                            If id = 0 Then
                                opt(7) = 1
                            Else
                                opt(7) = 0
                            End If
                        Case "短期設計せん断力"
                            ' The Method attribute is shifted by one, so Method 0 is stored as 1
                            ' and replaces the default set in beam_init.
                            opt(0) = RC6Mod.GetIntAttr(reader, "Method") + 1
                        Case "短期扱い"
                            dati(24) = RC6Mod.GetIntAttr(reader, "ID")
                        Case "スタラップ筋材料"
                            datf(31) = RC6Mod.GetFloatAttr(reader, "かぶり厚")

                        Case "Place"
                            ' Each Place start advances pos, so the first three Places of a Record
                            ' become places 0, 1 and 2.
                            pos += 1
                            value = RC6Mod.GetStrAttr(reader, "Name")
                            ' Cuts the name at its last 端, so a name of the form X端 keeps X; if 端
                            ' is absent or is the first character (index 0), the name is kept
                            ' whole.
                            index = value.LastIndexOf("端")
                            If index > 0 Then
                                value = value.Substring(0, index)
                            End If
                            ' Only the first and third places supply the left and right names; the
                            ' middle place's name is not stored.
                            If pos = 0 Then l_name = value
                            If pos = 2 Then r_name = value

                    End Select

                ElseIf reader.NodeType = XmlNodeType.Text Then
                    ' Text is routed by the name of the most recent start tag, held in tagname.
                    value = reader.Value
                    Select Case tagname

                        Case "Name"
                            title = value
                        Case "L"
                            datf(8) = RC6Mod.str_to_float(value)
                        Case "Lf左"
                            datf(9) = RC6Mod.str_to_float(value)
                        Case "Lf右"
                            datf(29) = RC6Mod.str_to_float(value)
                        Case "主筋"
                            If x_flg > 0 Then
                                RC6Mod.get_bar_data1(value, RC6Mod.bar_d_c, 11, _
                                            dati(20), index, dati(18))
                            End If
                        Case "n1"
                            datf(32) = RC6Mod.str_to_float(value)
                        Case "n2"
                            datf(33) = RC6Mod.str_to_float(value)
                        Case "スラブ筋"
                            RC6Mod.get_bar_data1(value, RC6Mod.bar_d_c, 11, _
                                        dati(22), index, dati(23))
                        Case "コンクリート材料"
                            RC6Mod.get_concrete_data(value, opt(6), datf(30))

                        Case "B"
                            ' Per-place fields go to fixed offsets in the block: B 0, D 1, ML 3,
                            ' MEd 4, QL 5, QE 6, ME 7; for example, D of place 1 lands in
                            ' datf(11).
                            If pos <> -1 Then datf(pos * Dn + 0) = RC6Mod.str_to_float(value)
                        Case "D"
                            If pos <> -1 Then datf(pos * Dn + 1) = RC6Mod.str_to_float(value)
                        Case "ML"
                            If pos <> -1 Then datf(pos * Dn + 3) = RC6Mod.str_to_float(value)
                        Case "ME"
                            If pos <> -1 Then datf(pos * Dn + 7) = RC6Mod.str_to_float(value)
                        Case "MEd"
                            If pos <> -1 Then datf(pos * Dn + 4) = RC6Mod.str_to_float(value)
                        Case "上端主筋"
                            ' Top bars use dati offsets 0 and 1, bottom bars 2 and 3, and ST 4 and
                            ' 5 of the place block, while dati(18) and dati(19) are shared by all
                            ' places.
                            If pos <> -1 Then RC6Mod.get_bar_data1(value, RC6Mod.bar_d_c, 11, _
                                        dati(pos * Sn), dati(pos * Sn + 1), dati(18))
                        Case "下端主筋"
                            If pos <> -1 Then RC6Mod.get_bar_data1(value, RC6Mod.bar_d_c, 11, _
                                        dati(pos * Sn + 2), dati(pos * Sn + 3), dati(18))
                        Case "QL"
                            If pos <> -1 Then datf(pos * Dn + 5) = RC6Mod.str_to_float(value)
                        Case "QE"
                            If pos <> -1 Then datf(pos * Dn + 6) = RC6Mod.str_to_float(value)
                        Case "ST"
                            If pos <> -1 Then RC6Mod.get_bar_data2(value, RC6Mod.bar_d_c, 11, _
                                        dati(pos * Sn + 4), dati(19), dati(pos * Sn + 5))

                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.Name = "X形配筋" Then
                        x_flg = 0

                    ElseIf reader.Name = "Place" Then
                        ' Only the end of the third Place resets pos, so a fourth Place in the
                        ' same Record would start again at 0 and overwrite the left-end values.
                        If pos = 2 Then pos = -1

                    ElseIf reader.Name = "Record" Then
                        ' Returns with the reader on the Record end tag, so beam_200's next Read
                        ' moves past this Record.
                        beam_201 = 1

                        Exit Function

                    End If
                End If
            Loop

        Catch ex As XmlException
            ' Rethrown so that beam_200's Catch reports 0 for the whole file.
            Throw
        Catch
            beam_201 = 0
        End Try

        ' Also reached when the input ends before the Record closes, so an unterminated Record is
        ' never written.
        beam_201 = 0

    End Function

    ''' <summary>
    ''' Prepares RC6Mod's shared tables and counters before any parsing, since beam_201 reads
    ''' bar_d_c and beam_170 reads datsize.
    ''' </summary>
    Private Sub ext_def()

        RC6Mod.bar_m_c(0) = "SD295"
        RC6Mod.bar_m_c(1) = "SD345"
        RC6Mod.bar_m_c(2) = "SD390"

        RC6Mod.bar_d_c(0) = "D10"
        RC6Mod.bar_d_c(1) = "D13"
        RC6Mod.bar_d_c(2) = "D16"
        RC6Mod.bar_d_c(3) = "D19"
        RC6Mod.bar_d_c(4) = "D22"
        RC6Mod.bar_d_c(5) = "D25"
        RC6Mod.bar_d_c(6) = "D29"
        RC6Mod.bar_d_c(7) = "D32"
        RC6Mod.bar_d_c(8) = "D35"
        RC6Mod.bar_d_c(9) = "D38"
        RC6Mod.bar_d_c(10) = "D41"

        ' bar_at(i) pairs with bar_d_c(i) by index, from D10 at 0 to D41 at 10.
        RC6Mod.bar_at(0) = 0.71
        RC6Mod.bar_at(1) = 1.27
        RC6Mod.bar_at(2) = 1.99
        RC6Mod.bar_at(3) = 2.87
        RC6Mod.bar_at(4) = 3.87
        RC6Mod.bar_at(5) = 5.07
        RC6Mod.bar_at(6) = 6.42
        RC6Mod.bar_at(7) = 7.94
        RC6Mod.bar_at(8) = 9.57
        RC6Mod.bar_at(9) = 11.4
        RC6Mod.bar_at(10) = 13.4

        RC6Mod.con_use = 21
        RC6Mod.con_g = 24.0
        RC6Mod.con_mat = 0

        RC6Mod.counter = 0
        RC6Mod.current = 0
        RC6Mod.mode = 0
        RC6Mod.t_count = 0

        RC6Mod.datsize = DATA_BYTE

    End Sub

    ''' <summary>
    ''' Writes one record as record number n and returns 1 once every write has completed; any I/O
    ''' or conversion exception propagates to beam_200.
    ''' </summary>
    Private Function beam_170(ByVal datf() As Single, _
                       ByVal dati() As Integer, _
                       ByVal resf() As Single, _
                       ByVal opt() As Integer, _
                       ByVal ud() As Integer, _
                       ByVal title As String, _
                       ByVal l_name As String, _
                       ByVal r_name As String, _
                       ByVal kei_mat() As Integer, _
                       ByVal n As Integer, _
              Optional ByVal flag As Integer = 0) As Integer
        Dim tmp As Short
        Dim i As Integer

        ' File number 1 is opened and closed for each record, which is why beam_200's Catch closes
        ' that number.
        FileOpen(1, RC6Mod.FilWrk, OpenMode.Binary, OpenAccess.Write)
        ' The position passed is (n - 1) * datsize + 1; with datsize 579, record 3 gives 1159.
        RC6Mod.title_fil(title, 0, (n - 1) * RC6Mod.datsize + 1)

        ' datf
        For i = 0 To Dn * 3 - 1
            ' Each Single is written as 4 bytes at the current position, so the order of these
            ' loops defines the record layout.
            FilePut(1, datf(i))
        Next

        ' resf
        For i = 0 To Rn * 3 - 1
            FilePut(1, resf(i))
        Next

        ' These extras are written in the order 31, 32, 30, not by index.
        FilePut(1, datf(31))
        FilePut(1, datf(32))
        FilePut(1, datf(30))

        ' dati
        For i = 0 To Sn * 3 - 1
            ' Integer values are narrowed to Short (2 bytes) before writing; a value outside
            ' -32768..32767 raises OverflowException.
            tmp = dati(i)
            FilePut(1, tmp)
        Next

        ' opt
        For i = 0 To 5
            ' Only opt(0)..opt(5) are written here; opt(6) and opt(7) are written further down.
            tmp = opt(i)
            FilePut(1, tmp)
        Next

        ' ud
        For i = 0 To 2
            tmp = ud(i)
            FilePut(1, tmp)
        Next

        ' Kei_Mat

        For i = 0 To 10
            tmp = kei_mat(i)
            FilePut(1, tmp)
        Next

        ' Packs opt(7), opt(8) and opt(9) as decimal digits; for example, opt(7) = 1 with the
        ' others 0 gives 1, and each value must stay within 0..9 to be separable.
        tmp = opt(7) + 10 * opt(8) + 100 * opt(9)
        FilePut(1, tmp)

        tmp = dati(18)
        FilePut(1, tmp)
        tmp = dati(19)
        FilePut(1, tmp)

        tmp = opt(6)
        FilePut(1, tmp)

        ' The two place names follow the fixed numeric fields.
        RC6Mod.name_fil(l_name, 0)
        RC6Mod.name_fil(r_name, 0)

        ' The tail blocks are written from the highest index down: datf 37 to 33, dati 24 to 20,
        ' resf 67 to 63, and a reader must expect that reversed order.
        For i = Dnmax To 33 Step -1
            FilePut(1, datf(i))
        Next
        For i = Snmax To 20 Step -1
            tmp = dati(i)
            FilePut(1, tmp)
        Next

        For i = Rnmax To 63 Step -1
            FilePut(1, resf(i))
        Next

        FileClose(1)

        beam_170 = 1

    End Function

    ''' <summary>
    ''' Restores the defaults for one Record; kei_mat is left as beam_200 filled it.
    ''' </summary>
    Private Sub beam_init(ByRef datf() As Single, _
                    ByRef dati() As Integer, _
                    ByRef resf() As Single, _
                    ByRef opt() As Integer, _
                    ByRef ud() As Integer, _
                    ByRef title As String, _
                    ByRef l_name As String, _
                    ByRef r_name As String, _
                    ByRef kei_mat() As Integer)

        Dim i As Integer
        For i = 0 To Dnmax
            datf(i) = 0
        Next

        datf(30) = 21.0 ' リセットごとにコン区分は初期化
        datf(31) = 40  ' かぶり厚さ
        datf(32) = 1.5  ' n1
        datf(33) = 1 ' n2


        ' Within each of the three dati place blocks, offset 4 defaults to 2 and every other
        ' offset to 0, which gives 2 at indices 4, 10 and 16.
        For i = 0 To Sn * 3 - 1
            If ((i Mod Sn) = 4) Then
                dati(i) = 2
            Else
                dati(i) = 0
            End If
        Next

        ' Clears the shared entries dati(18)..dati(24) before 18 and 19 receive their defaults.
        For i = Sn * 3 To Snmax
            dati(i) = 0
        Next

        ' 鉄筋材料デフォルト
        dati(18) = 4
        dati(19) = 0

        For i = 0 To Rnmax
            resf(i) = 0
        Next

        For i = 0 To 9
            opt(i) = 0
        Next
        ' opt(0) is replaced by Method + 1 whenever 短期設計せん断力 appears.
        opt(0) = 1
        opt(1) = 100
        opt(2) = 200

        For i = 0 To 2
            ud(i) = 0
        Next

        title = ""
        l_name = ""
        r_name = ""

    End Sub

End Class
