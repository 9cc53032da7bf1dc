' Reads records from the XML file named by XmlFileName and writes each complete one as a
' fixed-size binary record to FilWrk. col_200 first fills shared tables and sizes through ext_def
' and reads kei_mat. It then walks the document, and for every Record element it resets the
' buffers with col_init, fills them with col_201 and writes them with col_170 into slot rec.
' ext_def must run before parsing, because col_201 looks up bar_d_c and col_170 places records
' with datsize.
Imports System.Xml
Public Class CColBaseB
    ''' <summary>
    ''' datf1 holds one block per direction: X uses indices 0 to 13 and Y adds Dn1. For example, NL
    ''' for Y lands at 3 + 14 = 17. The old layout ends at 27, and 28 to 37 are the extra entries.
    ''' </summary>
    Const Dn1 As Integer = 14, Dn1max As Integer = 37, Dn1maxOld As Integer = 27
    ''' <summary>
    ''' dati1 uses the same idea with stride Sn1: X takes 0 to 5 and Y takes 6 to 11.
    ''' </summary>
    Const Sn1 As Integer = 6, Sn1max As Integer = 11
    Const Sn2 As Integer = 5
    Const Optmax As Integer = 15
    Const Rn As Integer = 39
    Const LOAD_IND As Integer = 10, BE_IND As Integer = 37, BH_IND As Integer = 38, FB_IND As Integer = 12
    Const R_IND As Integer = 31
    Const DATA_BYTE_OLD As Integer = 651, DATA_BYTE As Integer = 681
    Const UNT1 As Single = 1.0E-03, UNT2 As Single = 1.0E-05

    Public Function col_200() As Integer

        Dim datf1(Dn1max) As Single, datf2(1, 7) As Single, dati1(Sn1max) As Integer
        Dim dati2(Sn2) As Integer, kei_mat() As Integer
        Dim opt(Optmax) As Integer, resf(1, Rn) As Single, title As String, ud(1) As Integer
        Dim rec As Integer, reader As XmlTextReader
        ReDim kei_mat(10)

        rec = 0

        reader = New XmlTextReader(XmlFileName)
        ' With no resolver, DTDs and external entities named in the file are not fetched.
        reader.XmlResolver = Nothing
        ext_def()
        get_kei_mat(kei_mat)

        Try

            ' Elements other than Record are skipped here. col_201 reads past the record's own end
            ' tag, so the next Read resumes after it.
            Do While (reader.Read())
                Select Case reader.NodeType
                    Case XmlNodeType.Element '要素
                        If reader.Name = "Record" Then
                            col_init(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat)
                            ' A Record is counted only when col_201 reached its end tag. On a
                            ' non-XML exception the record is dropped, rec keeps its value and the
                            ' scan goes on.
                            If col_201(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, reader) > 0 Then
                                rec = rec + 1
                                col_170(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, rec, 1)
                            End If
                        End If
                    Case XmlNodeType.EndElement '終了要素
                    Case XmlNodeType.Text '内容
                    Case Else
                End Select
            Loop

        Catch

            ' Any exception, including an XML error passed on by col_201 or a narrowing overflow
            ' in col_170, makes the whole result 0. Records already written stay in the file.
            ' FileClose(1) closes the work file if col_170 failed while it was open.
            rec = 0
            FileClose(1)

        End Try

        reader.Close()
        col_200 = rec

    End Function
    ''' <summary>
    ''' Reads one Record up to its end tag. Returns 1 when the end tag is reached, passes an XML
    ''' error on, and returns 0 on any other exception.
    ''' </summary>
    Private Function col_201(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As System.Xml.XmlTextReader) As Integer

        ' i_dir is 0 inside a Place named X, 1 inside Y, and -1 elsewhere. Per-direction tags seen
        ' while it is -1 are ignored.
        Dim i_dir As Integer
        Dim bar_d As Integer, tagname As String, point As Integer, m_no As Integer, value As String
        Dim work As String
        Dim mem_no() As Integer
        Dim p_dat(7) As Single
        Dim p_exist As Integer
        ReDim mem_no(1)
        i_dir = -1
        p_exist = 0
        ' mem_no keeps -1 for a direction with no steel entry. The end-of-record logic reads -1 as
        ' "no steel in that direction".
        mem_no(0) = -1
        mem_no(1) = -1

        Try

            Do While (reader.Read())
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        ' tagname outlives its element, so a text node is matched against the most
                        ' recent start tag.
                        tagname = reader.Name
                        Select Case tagname
                            Case "Place"
                                work = GetStrAttr(reader, "Name")
                                If work = "X" Then
                                    i_dir = 0
                                ElseIf work = "Y" Then
                                    i_dir = 1
                                Else
                                    i_dir = -1
                                End If
                            Case "鉄骨"
                                ' The ID attribute is stored first. The text branch below uses it
                                ' to choose how the shape data is stored, then may overwrite it
                                ' with m_no.
                                If i_dir <> -1 Then mem_no(i_dir) = GetIntAttr(reader, "ID")
                            Case "種別"
                                If i_dir <> -1 Then dati1(i_dir * Sn1 + 3) = GetIntAttr(reader, "ID")
                            Case "鉄骨材料"
                                opt(5) = GetIntAttr(reader, "ID")
                            Case "アンカーボルト"
                                p_exist = 1
                            Case "材料"
                                If p_exist = 1 Then opt(10) = GetIntAttr(reader, "ID")
                        End Select
                    Case XmlNodeType.Text
                        value = reader.Value
                        Select Case tagname
                            Case "Name"
                                title = value
                            Case "B"
                                If i_dir <> -1 Then datf1(i_dir * Dn1) = str_to_float(value)
                            Case "D"
                                If i_dir <> -1 Then datf1(i_dir * Dn1 + 1) = str_to_float(value)
                            Case "主筋"
                                ' The call writes into dati1 at the direction's block start and
                                ' also sets bar_d and opt(6).
                                If i_dir <> -1 Then get_bar_data1(value, bar_d_c, 10, dati1(i_dir * Sn1), bar_d, opt(6))
                            Case "HOOP"
                                If i_dir <> -1 Then get_bar_data2(value, bar_d_c, 10, m_no, opt(7), dati1(i_dir * Sn1 + 2))
                            Case "鉄骨"
                                If i_dir <> -1 And value <> "" Then
                                    get_stl_memb(value, m_no, bar_d, p_dat, 0)
                                    ' IDs below 6 store the section per direction: bar_d goes to
                                    ' dati2(2 + i_dir), m_no is capped at 3 in dati2(i_dir), and
                                    ' all 8 p_dat values go to datf2's row for that direction. IDs
                                    ' of 6 or more keep the ID in mem_no and copy only the first 4
                                    ' values into row 0, whichever direction is current.
                                    If mem_no(i_dir) < 6 Then
                                        dati2(2 + i_dir) = bar_d
                                        If m_no < 3 Then
                                            dati2(i_dir) = m_no
                                        Else
                                            dati2(i_dir) = 3
                                        End If
                                        For point = 0 To 7
                                            datf2(i_dir, point) = p_dat(point)
                                        Next
                                        ' An m_no of 16 is stored as 5, so the end-of-record test
                                        ' treats it like member number 5.
                                        If m_no = 16 Then
                                            mem_no(i_dir) = 5
                                        Else
                                            mem_no(i_dir) = m_no
                                        End If
                                    Else
                                        For point = 0 To 3
                                            datf2(0, point) = p_dat(point)
                                        Next
                                    End If
                                End If
                            Case "NL"
                                If i_dir <> -1 Then datf1(3 + i_dir * Dn1) = str_to_float(value)
                            Case "ML"
                                If i_dir <> -1 Then datf1(5 + i_dir * Dn1) = str_to_float(value)
                            Case "QL"
                                If i_dir <> -1 Then datf1(7 + i_dir * Dn1) = str_to_float(value)
                            Case "NE"
                                If i_dir <> -1 Then datf1(4 + i_dir * Dn1) = str_to_float(value)
                            Case "ME"
                                If i_dir <> -1 Then datf1(6 + i_dir * Dn1) = str_to_float(value)
                            Case "QE"
                                If i_dir <> -1 Then datf1(8 + i_dir * Dn1) = str_to_float(value)
                            Case "Lf"
                                If i_dir <> -1 Then datf1(13 + i_dir * Dn1) = str_to_float(value)
                            Case "h"
                                If i_dir <> -1 Then datf1(11 + i_dir * Dn1) = str_to_float(value)
                            Case "Bx"
                                datf1(9) = str_to_float(value)
                            Case "By"
                                datf1(23) = str_to_float(value)
                            Case "Ax"
                                ' Anchor-bolt fields are accepted only between the アンカーボルト start
                                ' and end tags, where p_exist is 1.
                                If p_exist = 1 Then datf1(10) = str_to_float(value)
                            Case "Ay"
                                If p_exist = 1 Then datf1(24) = str_to_float(value)
                            Case "径"
                                If p_exist = 1 Then opt(9) = str_to_int(value, 0)
                            Case "本数-X"
                                ' The X and Y counts share one slot offset, index 1, in their
                                ' direction blocks: 1 and 6 + 1 = 7.
                                If p_exist = 1 Then dati1(1) = str_to_int(value, 0)
                            Case "本数-Y"
                                If p_exist = 1 Then dati1(7) = str_to_int(value, 0)
                            Case "埋込み長さ"
                                ' 埋込み長さ and コンクリート材料 are not tied to a direction or to p_exist, so
                                ' they are read wherever they appear.
                                datf1(30) = str_to_float(value)
                            Case "コンクリート材料"
                                get_concrete_data(value, opt(8), datf1(28))

                        End Select
                    Case XmlNodeType.EndElement
                        Select Case reader.Name
                            Case "Place"
                                i_dir = -1
                            Case "アンカーボルト"
                                p_exist = 0
                            Case "Record"
                                ' The checks run in order and the first match sets opt(4). For
                                ' example, X ID 16 (stored as 5) with Y ID 2 gives 2. A Y of -1
                                ' with X present gives 3. If no branch matches, opt(4) keeps the 0
                                ' set by col_init.
                                If mem_no(0) = 6 Or mem_no(1) = 6 Then
                                    opt(4) = 5
                                ElseIf mem_no(0) = 7 Or mem_no(1) = 7 Then
                                    opt(4) = 6
                                ElseIf mem_no(0) = -1 Then
                                    opt(4) = 4
                                ElseIf mem_no(1) = -1 Then
                                    opt(4) = 3
                                ElseIf mem_no(0) = 5 Then
                                    opt(4) = 2
                                ElseIf mem_no(1) = 5 Then
                                    opt(4) = 1
                                End If


                                Return 1
                        End Select

                End Select

            Loop

        Catch ex As XmlException
            Throw
        Catch

            Return 0

        End Try

        ' Not reached by a stream that ends before the record's end tag: the reader throws an XML
        ' error, which is passed on.
        Return 0

    End Function
    ''' <summary>
    ''' Fills the module-level lookup tables and default values that col_201 and col_170 read.
    ''' col_200 calls it before parsing starts.
    ''' </summary>
    Private Sub ext_def()

        bar_m_c(0) = "SD295"
        bar_m_c(1) = "SD345"
        bar_m_c(2) = "SD390"
        ' bar_d_c(i) pairs with bar_at(i), e.g. D10 with 0.71. Both have 11 entries.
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
        stl_def_add()

        con_use = 21.0
        con_g = 24.0
        con_mat = 0

        '## Global Variable Set

        counter = 0
        current = 0
        mode = 0
        t_count = 0
        ' datsize is the record stride that col_170 uses to place record n.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD


    End Sub
    Private Function col_170(ByVal datf1() As Single, ByVal datf2(,) As Single, ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf(,) As Single, ByVal opt() As Integer, ByVal ud() As Integer, _
    ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        '## This function generates input data for column analysis.

        Dim i As Integer, j As Integer, k As Integer

        ' The file is opened and closed once per record. FilePut therefore continues from wherever
        ' title_fil leaves the file position.
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        ' For a 1-based record n the offset is (n - 1) * datsize + 1. For example, n = 3 gives 2 *
        ' 681 + 1 = 1363.
        title_fil(title, 0, (n - 1) * datsize + 1)

        ' The newer entries 37 down to 28 are written first and in reverse order, then the old
        ' block 0 to 27 follows in index order.
        For i = Dn1max To Dn1maxOld + 1 Step -1
            FilePut(1, datf1(i))
        Next

        For i = 0 To Dn1maxOld
            FilePut(1, datf1(i))
        Next

        ' The numeric part is 38 + 16 + 80 Singles at 4 bytes each plus 12 + 6 + 16 + 2 + 11
        ' Shorts at 2 bytes each, which is 630 bytes.
        For j = 0 To 1
            For k = 0 To 7
                FilePut(1, datf2(j, k))
            Next
        Next

        For j = 0 To 1
            For k = 0 To Rn
                FilePut(1, resf(j, k))
            Next
        Next

        For j = 0 To Sn1max
            Dim x As Short
            ' The assignment narrows Integer to Short. A value outside the Short range throws
            ' OverflowException, which is not caught here and reaches col_200's handler.
            x = dati1(j)
            FilePut(1, x)
        Next

        For j = 0 To Sn2
            Dim x As Short
            x = dati2(j)
            FilePut(1, x)
        Next

        For j = 0 To Optmax
            Dim x As Short
            x = opt(j)
            FilePut(1, x)
        Next

        For j = 0 To 1
            Dim x As Short
            x = ud(j)
            FilePut(1, x)
        Next

        ' Writes all 11 entries of kei_mat, indices 0 to 10.
        For j = 0 To 10
            Dim x As Short
            x = kei_mat(j)
            FilePut(1, x)
        Next

        FileClose(1)

        col_170 = 1

    End Function
    ''' <summary>
    ''' Puts every buffer into its per-record default state. col_200 calls it before each Record, so
    ''' values from the previous record never carry over.
    ''' </summary>
    Private Sub col_init(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, _
    ByRef ud() As Integer, ByRef title As String, ByRef kei_mat() As Integer)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To Dn1max

            datf1(i) = 0.0!
        Next

        datf1(28) = 21.0  'fc
        datf1(29) = 4.0   'Es/Ec

        '鉄骨形状
        '  0   1   2   3
        ' tf2  bf2 tf1 bf1
        For i = 0 To Sn1max
            ' Within each direction block, offsets 0 and 1 start at 2, offset 2 at 100 and the
            ' rest at 0. For example, index 8 gives 8 Mod 6 = 2, so it gets 100.
            If (i Mod Sn1) < 2 Then
                dati1(i) = 2
            ElseIf ((i Mod Sn1) = 2) Then

                dati1(i) = 100
            Else
                dati1(i) = 0
            End If

        Next

        For i = 0 To 1
            For j = 0 To 7
                datf2(i, j) = 0.0
            Next
        Next

        For i = 0 To Sn2
            dati2(i) = 0
        Next

        '鉄骨材料 0:400　1:490 2:600
        For i = 0 To Optmax
            ' col_201 later sets opt(4) only from its end-tag checks, so a record with no matching
            ' case keeps this 0.
            opt(i) = 0
        Next

        opt(1) = 1 '使用せず
        opt(2) = 1 '計算しない

        ' This default stays in place unless get_bar_data1 sets opt(6) while the record's 主筋 text
        ' is read.
        opt(6) = 4

        'アンカーボルト径
        opt(9) = 20

        For i = 0 To 1
            For j = 0 To Rn
                resf(i, j) = 0.0
            Next
        Next

        title = ""

    End Sub
End Class
