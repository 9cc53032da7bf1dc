''' <summary>
''' Reads an XML document record by record and writes each Record element as a fixed-size binary
''' block into a work file, in two variants: CPanel_s for steel beam and column data, and CPanelSR
''' for member sizes, steel, hoop and concrete data. In each class the public entry first calls
''' ext_def to reset shared counters and set datsize, then scans for Record elements. For each one
''' it clears the arrays (init), fills them from the element's children (the 201 function), and on
''' success writes them as record n (the 170 function). The parser tracks both the last element name
''' opened and which member is open, and routes text by both. Record n is written at offset (n - 1)
''' * datsize + 1, so ext_def must run before any write, and any exception that reaches the entry
''' makes it return 0.
''' </summary>
Public Class CPanel_s

    '---------------------------------------------------
    '   CPanel  (CPanel_s.vb)
    '
    '       [1]RC5 XMLファイルからのテキスト抽出、クラスインスタンスを使っていない
    '       [2]CHART TEXTへの出力
    '           (1)鉄骨断面の応力度
    '           (2)鉄骨の応力分布
    '           (3)コンクリートの応力分布
    '
    '   修正履歴  2012/09/26  鉄骨の下階、上階の応力度テキスト出力

    '---------------------------------------------------

    Private Const EPS As Single = 0.001
    Private Const EPP As Single = 0.0001

    ''' <summary>
    ''' Dn, Sn and Rn are upper array bounds, so each array holds one more element than its
    ''' constant: datf1 and resf hold 10 Singles, and dati, opt and resi hold 6 Integers.
    ''' </summary>
    Private Const Dn As Integer = 9
    Private Const Sn As Integer = 5
    Private Const Rn As Integer = 9

    '------------------------------------------
    '     登録ファイルのデータ構成  動的に変更する
    '------------------------------------------
    Private Const DATA_BYTE_OLD As Integer = 209
    ''' <summary>
    ''' ext_def copies this into datsize, which sets the stride between records: record 3 starts at
    ''' byte 2 * 239 + 1 = 479. The numeric fields that panel_s_170 writes take 188 bytes: 38
    ''' Singles of 4 bytes and 18 Shorts of 2 bytes.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 239


    ''' <summary>
    ''' Returns the number of records written, or 0 when any exception reaches this function. n
    ''' grows only after panel_s_201 returns 1, so written records are numbered 1, 2, 3 with no gaps
    ''' even when some Record elements are skipped.
    ''' </summary>
    Public Function panel_s_200() As Integer
        Dim datf1(Dn) As Single
        Dim datf2(17) As Single
        Dim dati(Sn) As Integer
        Dim n As Integer
        Dim opt(Sn) As Integer
        Dim reader As Xml.XmlTextReader
        Dim resf(Rn) As Single
        Dim resi(Sn) As Integer
        Dim title As String

        '********************************************************
        '   n:save count
        ' 
        '	datf1[0] : NL			datf1[1] : NE			datf1[2] : BL
        '	datf1[3] : HL
        '	datf1[4] : Fc
        '	datf1[5] : TWL			datf1[6] : BFL			datf1[7] : dTFL
        '	datf1[8] : 中間補剛版
        '	datf1[9] : ML
        '
        '	datf2[0...4]	:	左
        '	datf2[5...9]	:	右
        '	datf2[10...13]	:	下
        '	datf2[14...17]	:	上
        '
        '	dati[0...3]		:	梁左、右、柱上、下の材料コード dati[4],[5]:予備
        '
        '	opt[0...3]	:	梁左、右、柱上、下がある時 1
        '	opt[4]		:	コンクリートの材料 0: F21 , 1: 特殊コンクリート
        '	opt[5]		:	予備
        '********************************************************

        n = 0
        reader = New Xml.XmlTextReader(XmlFileName)
        ' With no resolver, the reader does not fetch external DTDs or entities that the document
        ' references.
        reader.XmlResolver = Nothing

        ' This must run before the loop, because panel_s_170 computes each record's offset from
        ' datsize, which ext_def sets.
        Call ext_def()

        Try
            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        ' Each record starts from cleared arrays, so no value carries over from
                        ' the previous Record.
                        Call panel_s_init(datf1, datf2, dati, opt, resf, resi, title)
                        ' panel_s_201 consumes the reader up to the closing Record tag, and the
                        ' outer loop resumes after it. A record that returns 0 is neither counted
                        ' nor written.
                        If panel_s_201(datf1, datf2, dati, opt, resf, resi, title, reader) > 0 Then
                            n = n + 1
                            Call panel_s_170(datf1, datf2, dati, opt, resf, resi, title, n, 1) ' two data file
                        End If
                    End If
                End If
            End While
        Catch
            '	error: n=0
            n = 0
            ' panel_s_170 opens file 1 and closes it at its end, so this closes it when a write
            ' failed in between. Records already written are not removed; only the returned count
            ' becomes 0.
            FileClose(1)
        End Try
        reader.Close()
        Return n
    End Function

    ''' <summary>
    ''' Fills the arrays from one Record element. Returns 1 on its closing tag, passes an XML error
    ''' on, and returns 0 on any other exception.
    ''' </summary>
    Private Function panel_s_201(ByRef datf1() As Single, ByRef datf2() As Single, ByRef dati() As Integer, ByRef opt() As Integer, ByRef resf() As Single, ByRef resi() As Integer, ByRef title As String, ByRef reader As Xml.XmlTextReader) As Integer

        Dim ai As Integer
        Dim key As String
        Dim part As Integer
        Dim stl_d As Integer
        Dim stl_m As Integer
        Dim t_value As String

        ' get_stl_memb fills up to eight values here. Beams copy the first five and columns the
        ' first four into their slices of datf2.
        Dim t_datf2(7) As Single


        ' part says which member is open: 0 left beam, 1 right beam, 2 lower column, 3 upper
        ' column, -1 none or ignored.
        part = -1

        Try

            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    key = reader.Name
                    Select Case key
                        Case "左の梁"
                            part = 0
                            ' The left beam, right beam and upper column are dropped when their
                            ' Status attribute is 0, while the lower column is always taken. A
                            ' dropped member leaves part at -1, so its 部材, NL and NE text is
                            ' ignored and its opt entry stays 0.
                            If GetIntAttr(reader, "Status") = 0 Then
                                part = -1
                            End If
                        Case "右の梁"
                            part = 1
                            If GetIntAttr(reader, "Status") = 0 Then
                                part = -1
                            End If
                        Case "下の柱"
                            part = 2
                        Case "上の柱"
                            part = 3
                            If GetIntAttr(reader, "Status") = 0 Then
                                part = -1
                            End If
                        Case "鉄骨材料"
                            ' Both beams write their material code to dati(0) and both columns to
                            ' dati(1), so the later element of each pair overwrites the earlier
                            ' one.
                            If part = 0 Or part = 1 Then
                                dati(0) = GetIntAttr(reader, "ID")
                            ElseIf part = 2 Or part = 3 Then
                                dati(1) = GetIntAttr(reader, "ID")
                            End If
                    End Select
                    '
                ElseIf reader.NodeType = Xml.XmlNodeType.Text Then
                    t_value = reader.Value
                    ' key is the name of the last element opened. Text is matched to it and,
                    ' through part, to the enclosing member.
                    Select Case key
                        ' A Name element anywhere inside the Record sets title, and a later one
                        ' replaces it.
                        Case "Name"
                            title = t_value
                        Case "部材"
                            If part <> -1 Then
                                Call get_stl_memb(t_value, stl_d, stl_m, t_datf2, 1)

                                ' Example: part 1 copies t_datf2(0..4) into datf2(5..9), and part
                                ' 3 copies t_datf2(0..3) into datf2(14..17).
                                If part = 0 Then

                                    For ai = 0 To 4
                                        datf2(ai) = t_datf2(ai)
                                    Next
                                    'option
                                    opt(0) = 1

                                ElseIf part = 1 Then

                                    For ai = 0 To 4
                                        datf2(5 + ai) = t_datf2(ai)
                                    Next
                                    'option
                                    opt(1) = 1

                                ElseIf part = 2 Then

                                    For ai = 0 To 3
                                        datf2(10 + ai) = t_datf2(ai)
                                    Next
                                    'option
                                    opt(2) = 1

                                ElseIf part = 3 Then

                                    For ai = 0 To 3
                                        datf2(14 + ai) = t_datf2(ai)
                                    Next
                                    'option
                                    opt(3) = 1

                                End If

                            End If
                        Case "NL"
                            ' Only columns carry NL and NE. The lower column fills datf1(0) and
                            ' datf1(1), the upper column fills datf1(2) and datf1(3), and values
                            ' inside beams are ignored.
                            If part = 2 Then
                                datf1(0) = str_to_float(t_value)
                            ElseIf part = 3 Then
                                datf1(2) = str_to_float(t_value)
                            End If
                        Case "NE"
                            If part = 2 Then
                                datf1(1) = str_to_float(t_value)
                            ElseIf part = 3 Then
                                datf1(3) = str_to_float(t_value)
                            End If

                    End Select

                ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
                    Select Case reader.Name
                        Case "左の梁", "右の梁", "下の柱", "上の柱"
                            ' Closing a member clears part, so later text such as Name is not
                            ' taken as member data.
                            part = -1
                        ' Only the closing Record tag yields 1. If the document ends first, the
                        ' loop exits and 0 is returned.
                        Case "Record"
                            panel_s_201 = 1
                            Exit Function
                    End Select
                End If

            End While
        Catch ex As Xml.XmlException
            ' XML errors go up to panel_s_200, which stops reading and returns 0. Any other
            ' exception skips only this record, and the outer loop keeps reading from the reader's
            ' current position.
            Throw
        Catch

            panel_s_201 = 0
            Exit Function

        End Try

        panel_s_201 = 0

    End Function

    Private Sub ext_def()
        ' These shared values are set again on every call of panel_s_200, so each run starts from
        ' the same state. datsize is set before any record is written.
        counter = 0
        current = 0
        mode = 0
        t_count = 0

        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD
        Call stl_def()          '鉄骨のコード作成
        Call stl_def_add()      'コードの説明追加

    End Sub

    ''' <summary>
    ''' Writes one record into the work file; the order of the writes defines the layout. datf1,
    ''' datf2 and resf go as Singles, then dati, opt and resi are each narrowed to Short. The
    ''' function always returns 1, and any I/O or conversion error propagates to panel_s_200.
    ''' </summary>
    Private Function panel_s_170(ByVal datf1() As Single, ByVal datf2() As Single, ByVal dati() As Integer, ByVal opt() As Integer, ByVal resf() As Single, ByVal resi() As Integer, ByVal title As String, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim st As Short

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        ' The offset is 1-based: record 1 starts at byte 1 and record 2 at datsize + 1. The
        ' FilePut calls below pass no position, so each value goes wherever the previous write
        ' left the file position.
        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To Dn
            FilePut(1, datf1(i))
        Next i

        For i = 0 To 17
            FilePut(1, datf2(i))
        Next i

        For i = 0 To Rn
            FilePut(1, resf(i))
        Next i

        For i = 0 To Sn
            ' Narrowing to Short throws for values outside -32768 to 32767. Within panel_s_200 that ends the
            ' whole read with 0.
            st = dati(i)
            FilePut(1, st)
        Next i

        For i = 0 To Sn
            st = opt(i)
            FilePut(1, st)
        Next i

        For i = 0 To Sn
            st = resi(i)
            FilePut(1, st)
        Next i

        FileClose(1)
        panel_s_170 = 1

    End Function

    Private Sub panel_s_init(ByRef datf1() As Single, ByRef datf2() As Single, ByRef dati() As Integer, ByRef opt() As Integer, ByRef resf() As Single, ByRef resi() As Integer, ByRef title As String)
        Dim i As Integer

        'initialize
        For i = 0 To Dn
            datf1(i) = 0.0!
        Next i
        ' panel_s_201 never sets datf1(4), so every record carries 1.5 there.
        datf1(4) = 1.5!

        For i = 0 To 17
            datf2(i) = 0.0!
        Next i

        For i = 0 To Sn
            dati(i) = 0
        Next i

        For i = 0 To Sn
            opt(i) = 0
        Next i

        ' The parser never fills resf or resi, so they are written as zeros.
        For i = 0 To Rn
            resf(i) = 0.0!
        Next i

        For i = 0 To Sn
            resi(i) = 0
        Next i

        title = ""

    End Sub


End Class

''' <summary>
''' Follows the same read-and-write flow as CPanel_s with a wider record: a 24-Single datf1, a
''' 2-by-8 datf2, three Short arrays and the 11-entry kei_mat, which is built once per call rather
''' than once per record.
''' </summary>
Public Class CPanelSR

    '------------------------------------------------------
    '   CPanel  (CPanel_sr.vb)
    '
    '       [1]RC6 XMLファイルからのテキスト抽出、クラスインスタンスを使っていない
    '       [2]CHART TEXTへの出力
    '           (1)鉄筋断面の応力度
    '           (2)鉄筋の応力分布
    '           (3)コンクリートの応力分布
    '------------------------------------------------------

    Private Const Dn1max As Integer = 23          'datf1[]: 0...23
    ''' <summary>
    ''' panel_170 splits datf1 at this bound, writing indexes 23 down to 14 first and then 0 to 13.
    ''' </summary>
    Private Const Dn1maxOld As Integer = 13       'datf1[]: 0...13 for Old date format
    Private Const Sn1max As Integer = 5          'dati1[]: 0...5
    Private Const Sn2max As Integer = 5          'dati2[]: 0...5
    Private Const Optmax As Integer = 11         'opt[]: 0...11
    Private Const Rnmax As Integer = 9          'resf[]: 0...9

    '------------------------------------------
    '     登録ファイルのデータ構成  動的に変更する
    '------------------------------------------
    Private Const DATA_BYTE_OLD As Integer = 291
    ''' <summary>
    ''' The numeric fields that panel_170 writes take 270 bytes: 50 Singles and 35 Shorts. Record 2
    ''' starts at byte 322.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 321

    Private Const UNT1 As Single = 0.001
    Private Const UNT2 As Single = 0.00001

    Public Function panel_200() As Integer
        Dim datf1(Dn1max) As Single
        Dim datf2(1, 7) As Single
        Dim dati1(Sn1max) As Integer
        Dim dati2(Sn2max) As Integer
        Dim kei_mat() As Integer
        Dim n As Integer
        Dim opt(Optmax) As Integer
        Dim reader As Xml.XmlTextReader
        Dim resf(Rnmax) As Single
        Dim title As String

        '***************************************************************
        '   [1] Read XML File, except KEI_ALL
        '   [2] HuVC , HuVB , HUVT
        '   [3] Create KEI_MAT 2 * 11	(Add 20121015 )
        '   [4] RETURN VALUE n: record count
        '********************************************************

        ReDim kei_mat(10)
        n = 0
        reader = New Xml.XmlTextReader(XmlFileName)
        reader.XmlResolver = Nothing

        Call ext_def()

        ' kei_mat is filled once before the loop, and panel_init does not reset it, so the same 11
        ' values are written with every record.
        Call get_kei_mat(kei_mat)      'Create kei_mat
        '
        Try
            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        Call panel_init(datf1, datf2, dati1, dati2, resf, opt, title, kei_mat)
                        ' A Record that returns 0 is neither counted nor written, so record
                        ' numbers stay consecutive.
                        If panel_201(datf1, datf2, dati1, dati2, resf, opt, title, kei_mat, reader) > 0 Then
                            n = n + 1
                            Call panel_170(datf1, datf2, dati1, dati2, resf, opt, title, kei_mat, n, 1) ' two data file
                        End If
                    End If
                End If
            End While
        Catch
            '	error: n=0
            n = 0
            ' This closes file 1 if a write failed while it was open. Records already written are
            ' not removed.
            FileClose(1)
        End Try
        reader.Close()
        Return n
    End Function

    Private Function panel_201(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf() As Single, ByRef opt() As Integer, ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As Xml.XmlTextReader) As Integer

        Dim ai As Integer
        Dim key As String
        Dim stl_d As Integer
        Dim stl_m As Integer
        Dim part As Integer
        Dim t_float(7) As Single
        Dim t_value As String

        ' part is 1 inside a column element, 2 inside a beam element, and 0 otherwise.
        part = 0
        Try

            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    key = reader.Name
                    Select Case key
                        ' The three attributes go to opt(0) to opt(2). A Record with no 形状 element
                        ' keeps the default 1 from panel_init.
                        Case "形状"
                            opt(0) = GetIntAttr(reader, "上の柱")
                            opt(1) = GetIntAttr(reader, "左の梁")
                            opt(2) = GetIntAttr(reader, "右の梁")
                        Case "柱"
                            part = 1
                        Case "梁"
                            part = 2
                            ' Only the beam's Status is kept, in opt(6). Unlike CPanel_s, a beam
                            ' with Status 0 is still parsed.
                            opt(6) = GetIntAttr(reader, "Status")
                    End Select
                    '
                ElseIf reader.NodeType = Xml.XmlNodeType.Text Then
                    t_value = reader.Value
                    Select Case key
                        Case "Name"
                            title = t_value
                        ' Section sizes are routed by part: the column's B, D and dt fill datf1(0)
                        ' to datf1(2), and the beam's fill datf1(3) to datf1(5).
                        Case "B"
                            If part = 1 Then
                                datf1(0) = str_to_float(t_value)
                            ElseIf part = 2 Then
                                datf1(3) = str_to_float(t_value)
                            End If
                        Case "D"
                            If part = 1 Then
                                datf1(1) = str_to_float(t_value)
                            ElseIf part = 2 Then
                                datf1(4) = str_to_float(t_value)
                            End If
                        Case "dt"
                            If part = 1 Then
                                datf1(2) = str_to_float(t_value)
                            ElseIf part = 2 Then
                                datf1(5) = str_to_float(t_value)
                            End If
                        Case "鉄骨"
                            ' get_stl_memb runs even when part is 0, but its results are stored
                            ' only inside a column or a beam.
                            Call get_stl_memb(t_value, stl_d, stl_m, t_float, 0)
                            If part = 1 Then
                                dati2(2) = stl_m
                                ' The steel code is capped at 3: a stl_d of 5 is stored as 3,
                                ' while 2 stays 2. Column results go to dati2(0), dati2(2) and row
                                ' 0 of datf2, and beam results go to dati2(1), dati2(3) and row 1.
                                If stl_d < 3 Then
                                    dati2(0) = stl_d
                                Else
                                    dati2(0) = 3
                                End If
                                For ai = 0 To 7
                                    datf2(0, ai) = t_float(ai)
                                Next
                            ElseIf part = 2 Then
                                dati2(3) = stl_m
                                If stl_d < 3 Then
                                    dati2(1) = stl_d
                                Else
                                    dati2(1) = 3
                                End If
                                For ai = 0 To 7
                                    datf2(1, ai) = t_float(ai)
                                Next
                            End If
                        Case "階高-上"
                            If part = 1 Then
                                datf1(10) = str_to_float(t_value)
                            End If
                        Case "階高-下"
                            If part = 1 Then
                                datf1(11) = str_to_float(t_value)
                            End If
                        Case "HOOP"
                            If part = 1 Then
                                ' bar_d_c is passed with 10, its highest index. The outputs land
                                ' in opt(4) and dati1(0), and dati1(0) keeps 150 from panel_init
                                ' when no column HOOP is read.
                                Call get_bar_data2(t_value, bar_d_c, 10, stl_d, opt(4), dati1(0))
                            End If
                        ' Left-end values fill datf1(6), datf1(8) and datf1(15), and right-end
                        ' values fill datf1(7), datf1(9) and datf1(16).
                        Case "ML-左"
                            If part = 2 Then
                                datf1(6) = str_to_float(t_value)
                            End If
                        Case "ME-左"
                            If part = 2 Then
                                datf1(8) = str_to_float(t_value)
                            End If
                        Case "Mm-左"
                            If part = 2 Then
                                datf1(15) = str_to_float(t_value)
                            End If
                        Case "ML-右"
                            If part = 2 Then
                                datf1(7) = str_to_float(t_value)
                            End If
                        Case "ME-右"
                            If part = 2 Then
                                datf1(9) = str_to_float(t_value)
                            End If
                        Case "Mm-右"
                            If part = 2 Then
                                datf1(16) = str_to_float(t_value)
                            End If
                        Case "コンクリート材料"
                            ' This is read regardless of part and writes opt(5) and datf1(14).
                            ' Without it, datf1(14) keeps 21 from panel_init.
                            Call get_concrete_data(t_value, opt(5), datf1(14))
                    End Select
                    '
                ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
                    Select Case reader.Name
                        Case "柱", "梁"
                            ' Returning part to 0 keeps later text from being taken as member
                            ' data.
                            part = 0
                        Case "Record"
                            panel_201 = 1
                            Exit Function
                    End Select
                End If
            End While
        Catch ex As Xml.XmlException
            ' XML errors end the whole read in panel_200 with 0, while other exceptions skip only
            ' this record.
            Throw
        Catch

            panel_201 = 0
            Exit Function

        End Try
        panel_201 = 0
    End Function

    Private Sub ext_def()
        ' The tables are indexed in step: bar_d_c(i) pairs with bar_at(i), for i from 0 to 10.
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

        Call stl_def()          '鉄骨のコード作成


        con_use = 21.0     '設計基準強度
        con_g = 24.0     '単位重量（F24にする）
        con_mat = 0       'コンクリートの材料

        counter = 0
        current = 0
        mode = 0
        t_count = 0

        ' This is set on every call before any record is written, because panel_170 derives each
        ' record's offset from datsize.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

    ''' <summary>
    ''' Writes one record, and the order of the writes defines the layout. datf1 entries 14 to 23
    ''' come first in reverse, so the first value written is datf1(23) and the eleventh is datf1(0).
    ''' Then come datf2 row by row, resf, and the Short arrays dati1, dati2, opt and kei_mat.
    ''' </summary>
    Private Function panel_170(ByVal datf1() As Single, ByVal datf2(,) As Single, ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf() As Single, ByVal opt() As Integer, ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim st As Short

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For i = Dn1max To Dn1maxOld + 1 Step -1
            FilePut(1, datf1(i))
        Next i
        For i = 0 To Dn1maxOld
            FilePut(1, datf1(i))
        Next i

        For i = 0 To 1
            For j = 0 To 7
                FilePut(1, datf2(i, j))
            Next j
        Next i

        For i = 0 To Rnmax
            FilePut(1, resf(i))
        Next i

        For i = 0 To Sn1max
            st = dati1(i)
            FilePut(1, st)
        Next i

        For i = 0 To Sn2max
            st = dati2(i)
            FilePut(1, st)
        Next i

        ' opt has 12 entries, written as Shorts, which throw for values beyond the Short range.
        For i = 0 To Optmax
            st = opt(i)
            FilePut(1, st)
        Next i

        ' kei_mat is written as 11 Shorts, matching ReDim kei_mat(10) in panel_200; a shorter
        ' array throws here.
        For i = 0 To 10
            st = kei_mat(i)
            FilePut(1, st)
        Next i

        FileClose(1)
        panel_170 = 1

    End Function

    Private Sub panel_init(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf() As Single, ByRef opt() As Integer, ByRef title As String, ByRef kei_mat() As Integer)
        Dim i As Integer
        Dim j As Integer

        'initialize
        For i = 0 To Dn1max
            datf1(i) = 0.0!
        Next i

        ' datf1(2) and datf1(5) start at 60 and are replaced only by dt text read inside 柱 or 梁.
        datf1(2) = 60.0!
        datf1(5) = 60.0!

        datf1(14) = 21.0!     'sd=0でコンクリート強度を与える

        For i = 0 To Sn1max
            dati1(i) = 0
        Next i
        dati1(0) = 150    'フープピッチ

        For i = 0 To 1
            For j = 0 To 7
                datf2(i, j) = 0.0!
            Next j
        Next i

        For i = 0 To Sn2max
            dati2(i) = 0
        Next i

        ' opt(0) to opt(2) start at 1, so a Record without 形状 keeps them at 1; every later entry
        ' starts at 0.
        For i = 0 To Optmax
            If i <= 2 Then
                opt(i) = 1
            Else
                opt(i) = 0
            End If
        Next i

        For i = 0 To Rnmax
            resf(i) = 0.0!
        Next i

        title = ""

    End Sub

End Class
