' Reads beam records from the XML file named by XmlFileName and stores each one as a fixed-size
' binary record in the work file FilWrk. beam_200 drives the run. It sets the shared bar tables
' and record sizes through ext_def and loads kei_mat once. Then, for each Record element, it
' resets the buffers with beam_init, fills them with beam_201 and, if the Record closes, writes
' them with beam_170 as case number num_case. The buffers are split by position (0 left end, 1
' centre, 2 right end) with fixed strides, so beam_init, beam_201 and beam_170 must agree on every
' index.
Option Strict Off
Option Explicit On 

Imports System.Xml
Public Class CBeamSR

    ''' <summary>
    ''' Stride of datf1 per position: left end uses 0 to 9, centre 10 to 19, right end 20 to 29. For
    ''' example, D at the right end lands at 2 * 10 + 1 = 21.
    ''' </summary>
    Const Dn1 As Integer = 10
    ''' <summary>
    ''' Last index of datf1. Slots 30 to 41 hold values for the whole beam, such as concrete
    ''' strength at 30 and hole diameter at 36.
    ''' </summary>
    Const Dn1max As Integer = 41
    ''' <summary>
    ''' Last index of the three position blocks. beam_170 writes 0 to this value after it has
    ''' written 41 down to 30.
    ''' </summary>
    Const Dn1maxOld As Integer = 29
    ''' <summary>
    ''' Stride of dati1 per position: top bar at +0 and +1, bottom bar at +2 and +3, stirrup at +4,
    ''' stirrup pitch at +5. Sn1max is 3 * 6 - 1 = 17.
    ''' </summary>
    Const Sn1 As Integer = 6
    Const Sn1max As Integer = 17
    ''' <summary>
    ''' Upper bound of dati2. Slots 0 to 2 hold the shape index of each position, and slots 3 to 5
    ''' hold the second output of get_stl_memb.
    ''' </summary>
    Const Sn2 As Integer = 8
    Const Optmax As Integer = 19
    Const Rn As Integer = 28
    Const MAX_POS As Integer = 4
    Const DATA_BYTE_OLD As Integer = 1001
    ''' <summary>
    ''' Record length used by beam_170 to place record n at byte (n - 1) * 1031 + 1. For example,
    ''' record 3 starts at 2063.
    ''' </summary>
    Const DATA_BYTE As Integer = 1031
    ''' <summary>
    ''' Last index of DATA_TO_SNUM.
    ''' </summary>
    Const MAX_SHAPE As Integer = 4
    ''' <summary>
    ''' beam_201 stores the index of the matching code, not the code itself: code 15 is stored as 4.
    ''' </summary>
    Dim DATA_TO_SNUM() As Integer = {0, 1, 2, 3, 15} 'SteelColumnと違い、番号の並びが異なる


    ''' <summary>
    ''' Returns the number of records written, or 0 after any exception. Records already written by
    ''' beam_170 stay in the file even when 0 is returned.
    ''' </summary>
    Function beam_200() As Integer


        Dim datf1(Dn1max) As Single    'Ｂ、Ｄ、タブ、編長、Cr、εt、他
        Dim datf2(2, 7) As Single
        Dim dati1(Sn1max) As Integer
        Dim dati2(Sn2) As Integer
        Dim kei_mat() As Integer
        ' Holds 11 values, the same count that beam_170 writes.
        ReDim kei_mat(10)

        Dim xmlRead As XmlTextReader


        Dim resf(4, Rn) As Single
        Dim opt(Optmax) As Integer
        Dim ud(4) As Integer
        Dim title As String
        Dim l_name As String
        Dim r_name As String
        Dim num_case As Integer = 0


        xmlRead = New XmlTextReader(XmlFileName)
        ' With no resolver, the reader does not fetch external resources such as DTDs.
        xmlRead.XmlResolver = Nothing

        ' Must run before beam_201 and beam_170, which rely on bar_d_c and datsize.
        ext_def()


        '形状データの読み込み
        get_kei_mat(kei_mat)

        'データ読み込み、チェック、ワークファイル作成
        Try
            'xmlの読み込み
            While xmlRead.Read

                If xmlRead.NodeType = XmlNodeType.Element Then
                    ' beam_201 consumes the nodes up to the matching Record end tag, so this loop
                    ' resumes after it.
                    If xmlRead.Name = "Record" Then

                        'データの初期化
                        beam_init(datf1, datf2, dati1, dati2, resf, opt, ud, title, l_name, r_name, kei_mat)

                        '梁データ抽出
                        If beam_201(datf1, datf2, dati1, dati2, resf, opt, ud, title, l_name, r_name, kei_mat, xmlRead) > 0 Then
                            'ワークファイルに書き込み
                            num_case += 1
                            ' num_case is the 1-based record slot in the work file, so records are
                            ' stored in the order they are read.
                            beam_170(datf1, datf2, dati1, dati2, resf, opt, ud, title, l_name, r_name, kei_mat, num_case, 1)
                        End If

                    End If
                End If

            End While
        Catch
            ' Also reached by an XmlException rethrown from beam_201 and by file errors in
            ' beam_170. FileClose(1) closes the file if beam_170 left it open.
            num_case = 0
            FileClose(1)
        End Try

        'xmlのクローズ
        xmlRead.Close()
        beam_200 = num_case

    End Function


    ''' <summary>
    ''' Returns 1 on reaching the Record end tag. Passes an XML error on, and returns 0 on any
    ''' other exception. Text nodes are routed by the name of the most recent start element.
    ''' </summary>
    Function beam_201( _
    ByRef datf1() As Single, _
    ByRef datf2(,) As Single, _
    ByRef dati1() As Integer, _
    ByRef dati2() As Integer, _
    ByRef resf(,) As Single, _
    ByRef opt() As Integer, _
    ByRef ud() As Integer, _
    ByRef title As String, _
    ByRef l_name As String, _
    ByRef r_name As String, _
    ByRef kei_mat() As Integer, _
    ByRef reader As XmlTextReader) As Integer

        ' A value of -1 means no recognised Place is open, and every position-bound field is then
        ' ignored.
        Dim posi As Integer     '0:左端、1:中央、2:右端
        Dim name As String
        Dim value As String
        Dim att As String
        Dim i As Integer
        Dim temp As Integer
        Dim shape As Integer
        Dim sdata() As Single
        Dim id As Integer
        ' Counts Place names ending in 端. The first one becomes the left end and every later one
        ' the right end.
        Dim num_place As Integer

        ReDim sdata(7)

        num_place = 0
        posi = -1

        Try
            While reader.Read

                If reader.NodeType = XmlNodeType.Element Then
                    name = reader.Name

                    With reader
                        Select Case name

                            Case "Place"        '柱の位置
                                att = GetStrAttr(reader, "Name")
                                ' i > 0 needs at least one character before 端. "X1端" gives l_name
                                ' "X1", while a bare "端" falls through to the other branches.
                                i = att.LastIndexOf("端")
                                If i > 0 Then
                                    num_place += 1
                                    att = att.Substring(0, i)
                                    If (num_place = 1) Then
                                        posi = 0
                                        l_name = att
                                    Else
                                        posi = 2
                                        r_name = att
                                    End If

                                ElseIf att = "中央" Then
                                    posi = 1
                                Else
                                    posi = -1

                                End If


                            Case "鉄骨材料-端部"     '鉄骨材料-端部
                                opt(4) = GetIntAttr(reader, "ID")


                            Case "鉄骨材料-中央"     '鉄骨材料-中央
                                opt(5) = GetIntAttr(reader, "ID")


                            Case "スタラップ筋材料"      'スタラップ筋材料
                                datf1(31) = GetFloatAttr(reader, "かぶり厚")

                            Case "短期rQdの計算"     '短期rQdの計算
                                ' The Single is narrowed implicitly to Integer and rounded to the
                                ' nearest whole number.
                                opt(11) = GetFloatAttr(reader, "Method")
                                datf1(32) = GetFloatAttr(reader, "n")
                                ' n is clamped to at least 1, so 0.5 becomes 1.0.
                                If datf1(32) < 1.0 Then
                                    datf1(32) = 1.0F
                                End If

                            Case "継手部の断面欠損"   '継手部の断面欠損
                                datf1(36) = GetFloatAttr(reader, "穴径")


                           
                            Case Else

                        End Select
                    End With

                ElseIf reader.NodeType = XmlNodeType.Text Then              'テキスト

                    value = reader.Value

                    With reader
                        ' name keeps the last start element. End tags do not reset it, so any text
                        ' after a closing tag is routed by the previous element.
                        Select Case name
                            Case "Name"     '名前データ
                                title = value

                            Case "鉄骨"     '形状データ
                                If posi <> -1 Then
                                    get_stl_memb(value, shape, temp, sdata, 0)


                                    '断面形状番号の変換
                                    dati2(3 + posi) = temp
                                    ' If no code matches, dati2(posi) keeps the 0 set by
                                    ' beam_init.
                                    For id = 0 To MAX_SHAPE
                                        If shape = DATA_TO_SNUM(id) Then
                                            dati2(posi) = id
                                            Exit For
                                        End If
                                    Next id

                                    '断面寸法データの変換
                                    For id = 0 To 7
                                        datf2(posi, id) = sdata(id)
                                    Next id
                                End If

                            Case "B"        '幅
                                If posi <> -1 Then
                                    ' Width goes at the start of the position block, for example
                                    ' index 10 for the centre.
                                    datf1(posi * Dn1) = str_to_float(value)
                                End If
                            Case "D"        '成
                                If posi <> -1 Then
                                    datf1(posi * Dn1 + 1) = str_to_float(value)
                                End If
                            Case "上端主筋"     '上端主筋
                                If posi <> -1 Then
                                    ' 11 is the entry count of bar_d_c, indices 0 to 10.
                                    get_bar_data1(value, bar_d_c, 11, dati1(posi * Sn1), dati1(posi * Sn1 + 1), opt(12))
                                End If
                            Case "下端主筋"     '下端主筋
                                If posi <> -1 Then
                                    get_bar_data1(value, bar_d_c, 11, dati1(posi * Sn1 + 2), dati1(posi * Sn1 + 3), opt(12))
                                End If
                            Case "ST"       'スタラップ筋
                                If posi <> -1 Then
                                    get_bar_data2(value, bar_d_c, 11, dati1(posi * Sn1 + 4), opt(13), dati1(posi * Sn1 + 5))
                                End If
                            Case "ML"       '左曲げモーメント
                                If posi <> -1 Then
                                    datf1(3 + posi * Dn1) = str_to_float(value)
                                End If
                            Case "ME"       '中央曲げモーメント
                                ' ME and QL are kept only for the two ends, at 4/24 and 5/25. QE
                                ' below is kept only for the left end, at 6.
                                If posi = 0 Or posi = 2 Then
                                    datf1(4 + posi * Dn1) = str_to_float(value)
                                End If
                            Case "QL"       '左せん断力
                                If posi = 0 Or posi = 2 Then
                                    datf1(5 + posi * Dn1) = str_to_float(value)
                                End If
                            Case "QE"       '中央せん断力
                                If posi = 0 Then
                                    datf1(6) = str_to_float(value)
                                End If
                            Case "L"        '全長
                                ' Lengths and materials are not position-bound and are stored even
                                ' when posi is -1.
                                datf1(7) = str_to_float(value)
                            Case "Lj左"
                                datf1(9) = str_to_float(value)
                            Case "Lj右"
                                datf1(29) = str_to_float(value)
                            Case "Lf左"
                                datf1(8) = str_to_float(value)
                            Case "Lf右"
                                datf1(28) = str_to_float(value)

                            Case "コンクリート材料"
                                get_concrete_data(value, opt(2), datf1(30))
                            Case "ウェブの有効率-端部"
                                datf1(34) = str_to_float(value)
                            Case "ウェブの有効率-継手部"
                                datf1(35) = str_to_float(value)
                            Case "継手部の断面欠損"
                                opt(3) = get_list_index(value, blt_c, 4)


                        End Select
                    End With


                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.Name = "Place" Then
                        ' Resetting posi here keeps text between Place elements from being
                        ' assigned to the last position.
                        posi = -1
                    ElseIf reader.Name = "Record" Then
                        '書き込み
                        Return 1
                    End If

                End If

            End While
        Catch ex As XmlException
            Throw
        Catch
            ' On any other error the Record is skipped, and beam_200 carries on with the next one.
            beam_201 = 0
            Exit Function
        End Try

        'NOーDATA

        Return 0

    End Function

    ''' <summary>
    ''' Fills the shared bar tables and per-run counters. bar_at is paired with bar_d_c by index, so
    ''' bar_at(4) belongs to "D22".
    ''' </summary>
    Sub ext_def()

        '梁データ読み込み時、カラムデータも定義する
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

        '梁の初期化
        con_use = 21
        con_g = 24
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        ' beam_170 uses datsize to compute record offsets.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

    ''' <summary>
    ''' Each call reopens file 1, places the title at the start of record n, then appends the fields
    ''' in order. The numeric part is 211 Singles (844 bytes) plus 63 Shorts (126 bytes), 970 bytes
    ''' in all.
    ''' </summary>
    Function beam_170(ByVal datf1() As Single, ByVal datf2(,) As Single, ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf(,) As Single, ByVal opt() As Integer, ByVal ud() As Integer, ByVal title As String, ByVal l_name As String, ByVal r_name As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim s_space As Short

        '計算データファイルに書き込み
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        '編名
        title_fil(title, 0, (n - 1) * datsize + 1)

        '第一記録
        For i = Dn1max To 30 Step -1 '順序に注意
            ' Writes indices 41 down to 30 first, then 0 to 29 in the loop below. Changing this
            ' order shifts every field in the record.
            FilePut(1, datf1(i))
        Next i
        For i = 0 To Dn1maxOld
            FilePut(1, datf1(i))
        Next i

        For i = 0 To 2
            For j = 0 To 7
                FilePut(1, datf2(i, j))
            Next j
        Next i

        For i = 0 To MAX_POS
            For j = 0 To Rn
                FilePut(1, resf(i, j))
            Next j
        Next i

        '第二記録
        For i = 0 To Sn1max
            ' Each Integer is narrowed to a 2-byte Short. A value outside -32768 to 32767
            ' overflows, and the exception reaches the catch in beam_200.
            s_space = dati1(i)
            FilePut(1, s_space)
        Next i

        For i = 0 To Sn2
            s_space = dati2(i)
            FilePut(1, s_space)
        Next i

        For i = 0 To Optmax
            s_space = opt(i)
            FilePut(1, s_space)
        Next i

        For i = 0 To 4
            s_space = ud(i)
            FilePut(1, s_space)
        Next i

        For i = 0 To 10
            s_space = kei_mat(i)
            FilePut(1, s_space)
        Next i


        '名称１
        name_fil(l_name, 0)

        '名称２
        name_fil(r_name, 0)


        '書き込み
        FileClose(1)
        ' Always returns 1; errors surface as exceptions instead.
        beam_170 = 1

    End Function

    ''' <summary>
    ''' Resets every buffer except ud and kei_mat. kei_mat therefore keeps the values from
    ''' get_kei_mat for every record.
    ''' </summary>
    Sub beam_init(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, ByRef l_name As String, ByRef r_name As String, ByRef kei_mat() As Integer)

        Dim i As Integer
        Dim j As Integer

        'データを初期化する
        For i = 0 To Dn1max
            datf1(i) = 0.0
        Next i

        ' These defaults stay in place whenever a Record omits the matching element.
        datf1(30) = 21 'コンクリートの設計基準強度
        datf1(31) = 40 'スタラップのかぶり厚さ

        datf1(32) = 2.0 'n
        datf1(33) = 1.0 'iEoJ
        datf1(34) = 1.0 'iEoR
        datf1(35) = 1.0 'iEoL
        datf1(36) = 2.0 '継手に穴がある場合の穴の直径

        For i = 0 To 2
            dati1(i * Sn1) = 2 '上端主筋
            dati1(i * Sn1 + 2) = 2 '下端主筋
            dati1(i * Sn1 + 4) = 2 'スタラップ
            ' Default stirrup pitch is 200 for each of the three positions.
            dati1(i * Sn1 + 5) = 200 'スタラップピッチ
            dati1(i * Sn1 + 1) = 0
            dati1(i * Sn1 + 3) = 0
        Next i
        For i = 0 To 2
            For j = 0 To 7
                datf2(i, j) = 0.0
            Next j
        Next i
        For i = 0 To Sn2
            dati2(i) = 0
        Next i


        For i = 0 To Optmax
            opt(i) = 0
        Next i
        ' Non-zero option defaults. opt(3) is replaced only by the joint-loss text, and opt(12)
        ' only by the main-bar parsing.
        opt(3) = 2
        opt(6) = 1
        opt(7) = 1

        opt(12) = 4


        For i = 0 To MAX_POS
            For j = 0 To Rn
                resf(i, j) = 0.0
            Next j
        Next i

        '文字データ
        title = ""
        l_name = ""
        r_name = ""

    End Sub

End Class
