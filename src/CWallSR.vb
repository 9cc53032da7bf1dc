' Converts wall records with embedded steel, beams and opening reinforcement from an XML file into
' fixed-size binary records in the work file. swall_200 scans for Record elements and resets the
' arrays with swall_init for each one. It then lets swall_201 read the record's elements into
' datf, dati and title, and has swall_170 write the result to slot cnt of FilWrk. ext_def must run
' first, because it fills the shared bar, kei and steel tables and sets datsize, the slot stride.
' kei_mat is computed once per run and written with every record.
Imports System.Xml
Imports System.Math
Public Class CWallSR
    ''' <summary>
    ''' These are upper bounds: datf holds 40 Singles, dati 30 Integers and resf 30 Singles, and
    ''' swall_170 writes all of them.
    ''' </summary>
    Const Dnmax As Integer = 39
    Const Snmax As Integer = 29
    Const Rnmax As Integer = 29
    Const DATA_BYTE_OLD As Integer = 383
    ''' <summary>
    ''' The numeric fields swall_170 writes take 362 bytes of each 413-byte slot: 70 Singles and 41
    ''' Shorts.
    ''' </summary>
    Const DATA_BYTE As Integer = 413
    Const RC_DT As Single = 6.0!
    ''' <summary>
    ''' S_IND is the index of the 種別 code in dati.
    ''' </summary>
    Const S_IND As Integer = 21
    ''' <summary>
    ''' Returns the number of records written; a record counts only if swall_201 reaches its closing
    ''' Record tag. Any exception, including an XmlException rethrown from swall_201 or an overflow
    ''' while writing, makes the run return 0 and closes file number 1.
    ''' </summary>
    Public Function swall_200() As Integer
        Dim datf(Dnmax) As Single
        Dim dati(Snmax) As Integer
        Dim kei_mat(10) As Integer
        Dim resf(Rnmax) As Single
        Dim title As String
        Dim reader As XmlTextReader
        Dim cnt As Integer
        cnt = 0
        reader = New XmlTextReader(XmlFileName)
        Call ext_def()
        Call get_kei_mat(kei_mat)
        Try
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        ' The arrays are reused across records and must be reset first, so omitted
                        ' fields get defaults and not the previous record's values.
                        Call swall_init(datf, dati, resf, title, kei_mat)
                        If swall_201(datf, dati, resf, title, kei_mat, reader) > 0 Then
                            cnt = cnt + 1
                            ' cnt is incremented before the write, so slots are numbered from 1.
                            Call swall_170(datf, dati, resf, title, kei_mat, cnt, 1)
                        End If
                    End If
                End If
            End While
        Catch
            cnt = 0
            FileClose(1)
        End Try
        reader.Close()
        swall_200 = cnt
    End Function

    ''' <summary>
    ''' column marks the columns, girder marks the beams (upper 0, lower 1), and reinf marks 内蔵ブレース
    ''' 0, 内蔵鉄板 1 and the opening bars 2 and 3. Closing any of these clears all three flags, so
    ''' after an inner element closes, the outer scope is unset too.
    ''' </summary>
    Private Function swall_201( _
      ByRef datf() As Single, _
      ByRef dati() As Integer, _
      ByRef resf() As Single, _
      ByRef title As String, _
      ByRef kei_mat() As Integer, _
      ByRef reader As XmlTextReader _
  ) As Integer
        Dim readerData As String
        Dim readerNode As String
        Dim count As Integer
        Dim dummy As Integer
        Dim idx As Integer
        Dim stl(7) As Single
        ' Each flag is -1 outside its element. column is tested before girder, so column data wins
        ' if both are set.
        Dim column As Integer = -1
        Dim girder As Integer = -1
        Dim reinf As Integer = -1
        Try
            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    '要素
                    readerNode = reader.Name
                    Select Case readerNode
                        Case "左の柱"
                            column = 0
                        Case "右の柱"
                            column = 1
                        Case "上の梁"
                            girder = 0
                        Case "下の梁"
                            girder = 1
                        Case "内蔵ブレース"
                            reinf = 0
                        Case "内蔵鉄板"
                            reinf = 1
                        Case "開口補強筋-縦"
                            reinf = 2
                        Case "開口補強筋-横"
                            reinf = 3
                        Case "材料"
                            ' 材料 is stored only inside one of the four reinf scopes, and all four
                            ' share dati(24), so the last one read wins.
                            If reinf <> -1 Then
                                dati(24) = GetIntAttr(reader, "ID")
                            End If
                        Case "鉄骨材料"
                            ' 鉄骨材料 and 種別 take their ID attribute wherever they appear in the
                            ' record.
                            dati(23) = GetIntAttr(reader, "ID")
                        Case "種別"
                            dati(S_IND) = GetIntAttr(reader, "ID")
                    End Select
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    '要素のデータ
                    readerData = reader.Value
                    ' readerNode keeps the latest start element name, so text is attributed to the
                    ' tag that encloses it.
                    Select Case readerNode
                        Case "Name"
                            title = readerData
                        Case "t"
                            ' Thickness goes to datf(0) only outside every reinf scope. Inside
                            ' 内蔵鉄板 it goes to datf(17), and inside the brace or opening bar
                            ' elements it is ignored.
                            If reinf = -1 Then
                                datf(0) = str_to_float(readerData)
                            ElseIf reinf = 1 Then
                                datf(17) = str_to_float(readerData)
                            End If
                        Case "L"
                            datf(1) = str_to_float(readerData)
                        Case "H"
                            datf(2) = str_to_float(readerData)
                        Case "Hd"
                            datf(3) = str_to_float(readerData)
                        Case "開口L"
                            datf(4) = str_to_float(readerData)
                        Case "開口H"
                            datf(5) = str_to_float(readerData)
                        Case "割増率"
                            datf(11) = str_to_float(readerData)
                        Case "QE"
                            datf(10) = str_to_float(readerData)
                        Case "壁筋"
                            ' Only the second and third outputs are kept, in dati(0) and dati(1).
                            Call get_bar_data2(readerData, kei, 8, dummy, dati(0), dati(1))
                        Case "B"
                            '柱幅
                            If column <> -1 Then
                                ' For B and D, columns use datf(6)/(7) on the left and datf(8)/(9)
                                ' on the right; beams use datf(12)/(13) for the upper and
                                ' datf(14)/(15) for the lower.
                                datf(6 + 2 * column) = str_to_float(readerData)
                                '梁幅
                            ElseIf girder <> -1 Then
                                datf(12 + 2 * girder) = str_to_float(readerData)
                            End If
                        Case "D"
                            '柱せい
                            If column <> -1 Then
                                datf(7 + 2 * column) = str_to_float(readerData)
                                '梁せい
                            ElseIf girder <> -1 Then
                                datf(13 + 2 * girder) = str_to_float(readerData)
                            End If
                        Case "HOOP"
                            '柱帯筋
                            If column <> -1 Then
                                ' The first output is discarded, so dati(8) and dati(11) keep
                                ' their default 2. The left column fills dati(9) and dati(10), and
                                ' the right column fills dati(12) and dati(13).
                                Call get_bar_data2(readerData, bar_d_c, 10, dummy, dati(9 + 3 * column), dati(10 + 3 * column))
                            End If
                        Case "ST"
                            '梁帯筋
                            If girder <> -1 Then
                                ' Beams use the same layout: the upper beam fills dati(15) and
                                ' dati(16) and the lower dati(18) and dati(19), while dati(14) and
                                ' dati(17) keep their default 2.
                                Call get_bar_data2(readerData, bar_d_c, 10, dummy, dati(15 + 3 * girder), dati(16 + 3 * girder))
                            End If
                        Case "鉄骨"
                            '柱鉄骨
                            If column <> -1 Then
                                ' Only the first four of the eight stl values are kept, at
                                ' datf(21) to datf(24) for the left column and datf(25) to
                                ' datf(28) for the right.
                                get_stl_memb(readerData, dummy, count, stl, 1)
                                For idx = 0 To 3
                                    datf(21 + 4 * column + idx) = stl(idx)
                                Next
                                '梁鉄骨
                            ElseIf girder <> -1 Then
                                ' Beams store at datf(29) to datf(32) for the upper and datf(33)
                                ' to datf(36) for the lower, so 4 * girder selects the block.
                                get_stl_memb(readerData, dummy, count, stl, 1)
                                For idx = 0 To 3
                                    datf(29 + 4 * girder + idx) = stl(idx)
                                Next
                            End If
                        Case "b"
                            '柱鉄骨有効幅
                            If column <> -1 Then
                                ' The left column goes to datf(37) and the right to datf(38).
                                datf(37 + column) = str_to_float(readerData)
                            End If
                        Case "A"
                            '内蔵ブレース断面積
                            If reinf = 0 Then
                                datf(16) = str_to_float(readerData)
                            End If
                        Case "コンクリート材料"
                            ' Fills dati(20) and datf(18); if this element is absent, datf(18)
                            ' keeps the default 21 from swall_init.
                            Call get_concrete_data(readerData, dati(20), datf(18))
                        Case "鉄筋"
                            '開口補強筋
                            If reinf = 2 Then
                                ' The middle output lands in count and is discarded. Vertical
                                ' opening bars fill dati(2) and dati(3), and horizontal ones fill
                                ' dati(4) and dati(5).
                                Call get_bar_data1(readerData, bar_d_c, 10, dati(2), count, dati(3))
                            ElseIf reinf = 3 Then
                                Call get_bar_data1(readerData, bar_d_c, 10, dati(4), count, dati(5))
                            End If
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    '終了要素
                    If reader.Name = "左の柱" Or reader.Name = "右の柱" Or reader.Name = "上の梁" Or reader.Name = "下の梁" Or reader.Name = "内蔵ブレース" Or reader.Name = "内蔵鉄板" Or reader.Name = "開口補強筋-縦" Or reader.Name = "開口補強筋-横" Then
                        column = -1
                        girder = -1
                        reinf = -1
                    ElseIf reader.Name = "Record" Then
                        ' Returning here leaves the reader just after this record for the loop in
                        ' swall_200.
                        Return 1
                    End If
                End If

            Loop
        Catch ex As XmlException
            ' Malformed XML propagates, so swall_200 ends the run instead of writing a partial
            ' record.
            Throw
        Catch
            ' Any other exception drops only this record, and swall_200 keeps scanning from the
            ' reader's current position.
            Return 0
        End Try
        ' Reached when the document ends inside a record, so that record is dropped.
        Return 0
    End Function

    ''' <summary>
    ''' Fills the same shared tables as CSwall.ext_def, plus stl_def, and resets the shared
    ''' counters. It must run before any write, because datsize comes from here.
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
        kei(0) = "   D10"
        kei(1) = "D10D13"
        kei(2) = "   D13"
        kei(3) = "D13D16"
        kei(4) = "   D16"
        kei(5) = "D16D19"
        kei(6) = "   D19"
        kei(7) = "   D22"
        kei(8) = "   D25"
        stl_def()
        con_use = 21
        con_g = 24
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        ' This overwrites the shared datsize, so records written after this call use the 413-byte
        ' stride.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD
    End Sub
    ''' <summary>
    ''' Writes one record. title_fil gets the slot start (n - 1) * datsize + 1, for example 414 for
    ''' n = 2, and datf, resf, dati and kei_mat then follow in that order. Unlike CSwall, every dati
    ''' entry gets its own Short, with no packing.
    ''' </summary>
    Private Function swall_170( _
   ByVal datf() As Single, _
   ByVal dati() As Integer, _
   ByVal resf() As Single, _
   ByVal title As String, _
   ByVal kei_mat() As Integer, _
   ByVal n As Integer, _
   Optional ByVal flag As Integer = 0 _
     ) As Integer
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        title_fil(title, 0, (n - 1) * datsize + 1)
        Dim i As Integer
        For i = 0 To Dnmax
            FilePut(1, datf(i))
        Next
        For i = 0 To Rnmax
            FilePut(1, resf(i))
        Next
        For i = 0 To Snmax
            Dim ipt As Short
            ' Each Integer is narrowed to a Short; an out-of-range value raises OverflowException
            ' and ends the run in swall_200.
            ipt = dati(i)
            FilePut(1, ipt)
        Next

        For i = 0 To 10
            Dim ipt As Short
            ipt = kei_mat(i)
            FilePut(1, ipt)
        Next
        FileClose(1)
        Return 1
    End Function
    ''' <summary>
    ''' Sets the defaults for fields a record omits. The arrays must have at least Dnmax + 1, Snmax
    ''' + 1 and Rnmax + 1 entries.
    ''' </summary>
    Public Sub swall_init( _
   ByRef datf() As Single, _
   ByRef dati() As Integer, _
   ByRef resf() As Single, _
   ByRef title As String, _
   ByRef kei_mat() As Integer _
    )
        Dim ndx As Integer
        For ndx = 0 To Dnmax
            datf(ndx) = 0.0
        Next
        ' 割増率 defaults to 1.5, and the concrete value datf(18) defaults to 21, the same value
        ' ext_def gives con_use.
        datf(11) = 1.5
        datf(18) = 21
        For ndx = 0 To Snmax
            ' The pairs 2/3 and 4/5 start at 2 and 1, the column hoop triples start at 2, 1 and
            ' 100, and the beam ST triples start at 2, 1 and 200. dati(1) starts at 200 and the 種別
            ' code at 1.
            Select Case ndx
               Case 1
                dati(ndx) = 200
                Case 2, 4, 8, 11, 14, 17
                    dati(ndx) = 2
                Case 3, 5, 9, 12, 15, 18
                    dati(ndx) = 1
                Case 10, 13
                    dati(ndx) = 100
                Case 16, 19
                    dati(ndx) = 200
                Case 21
                    dati(ndx) = 1
                Case Else
                    dati(ndx) = 0
            End Select
        Next
        For ndx = 0 To Rnmax
            resf(ndx) = 0.0
        Next
        title = ""
    End Sub
End Class
