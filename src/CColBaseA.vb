''' <summary>
''' Reads column records from the XML file named by XmlFileName and writes each one as a fixed-size
''' binary record into FilWrk. col_200 drives the run: ext_def fills the shared bar and steel
''' tables, and get_kei_mat fills the matrix numbers. Then, for each Record element, col_init resets
''' the arrays, col_201 fills them from the XML, and col_170 writes them out. col_201 reads from the
''' same XmlTextReader as col_200 until the Record end tag, so the outer loop picks up after that
''' record. The arrays are sized once per call and reused for every record.
''' </summary>
Public Class CColBaseA
    '***********************************************************
    '   XML data file reading program   Feb. 22. 2013
    '   ToChart.exe   Ver2.00（XMLファイル）
    '            col_base.dll,col_base1.dll  Ver2.00（XMLファイル）
    '            col_base.dll  Ver2.00（RC-Win標準ファイル）
    '                           column data
    '***********************************************************


    ' Defined Data Number

    Private Const Dn1 As Integer = 14           'Number of Data (Real)
    ''' <summary>
    ''' Top index of datf1, so it holds 38 Singles; col_170 writes all of them, and col_201 fills no
    ''' slot above 29.
    ''' </summary>
    Private Const Dn1max As Integer = 37        'Max. Number of Data  (Expanded in L110)
    ''' <summary>
    ''' Splits datf1 for col_170: slots 0 to 27 are written in order, but slots 28 to 37 are written
    ''' before them, in reverse.
    ''' </summary>
    Private Const Dn1maxOld As Integer = 27     'Max. Number of Data  (until L95)
    ''' <summary>
    ''' Stride between the X and Y blocks of dati1: X main bar data starts at dati1(0), and Y starts
    ''' at dati1(6).
    ''' </summary>
    Private Const Sn1 As Integer = 6            'Number of Data (Short)
    ''' <summary>
    ''' dati1 has 12 entries, each written by col_170 as a 2-byte Short.
    ''' </summary>
    Private Const Sn1max As Integer = 11        'Max. Number of Data  (Expanded in L110)
    ''' <summary>
    ''' dati2 has 6 entries: slots 0 and 1 take the section kind for X and Y, and slots 2 and 3 take
    ''' sec_pl.
    ''' </summary>
    Private Const Sn2 As Integer = 5            'Number of Section Data
    Private Const Optmax As Integer = 15        'Number of Option Data (Increased in L50)
    ''' <summary>
    ''' Each of the two resf rows has 36 Singles; nothing here sets them beyond the zeros from
    ''' col_init.
    ''' </summary>
    Private Const Rn As Integer = 35            'Number of Reslt Data
    Private Const LOAD_IND As Integer = 10
    Private Const DATA_BYTE_OLD As Integer = 619
    ''' <summary>
    ''' Copied into datsize by ext_def and used by col_170 as the byte stride between records.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 649

    ' Fixed Value
    Private Const UNT1 As Single = 0.001
    Private Const UNT2 As Single = 0.00001


    ''' <summary>
    ''' Returns the number of records written, or 0 if any exception reaches the Catch, even when
    ''' earlier records were already written.
    ''' </summary>
    Public Function col_200() As Integer
        '  Read Column Basic data file of Extended RC-Win (*.xml)

        '（1） Definition of Variables
        '                    (1) Real Data
        'Data::  datf1(0:Dn1max):Real Data
        'Resu::  resf(1,0:Rn):  Design Results
        '                     (2) Integer Data
        'Counter::  dati1(0:Sn1max):Short Integer,
        '           dati2(0:Sn2):Short Integer,
        '           opt(0:Optmax):Short Integer,
        '           ud(1):Short Integer
        'Matrix Number::  kei_mat(0:Sn1max-1):Integer
        '                     (3) String Data

        Dim datf1(Dn1max) As Single                 'Real Data
        Dim resf(1, Rn) As Single                   'Design Results
        Dim dati1(Sn1max) As Integer                'Integer Data
        Dim dati2(Sn2) As Integer                   'Integer Data dati2(0-2) Section Type , dati2(3,4) ID as STEELMEMB
        Dim datf2(1, 7) As Single
        Dim opt(Optmax) As Integer
        Dim ud(1) As Integer
        Dim title As String
        Dim kei_mat(10) As Integer          'Matrix Number
        Dim counter As Integer
        Dim reader As System.Xml.XmlTextReader

        'Get Matrix Number
        counter = 0
        reader = New System.Xml.XmlTextReader(XmlFileName)
        ' Define Extended RC-Win Variables
        ext_def()
        ' kei_mat is filled once here, and col_init never clears it, so every record carries the
        ' same matrix numbers.
        Call get_kei_mat(kei_mat)

        'Read XML data file
        Try
            ' Only Record elements are acted on here; all nested elements are consumed inside
            ' col_201.
            Do While reader.Read
                If reader.NodeType = System.Xml.XmlNodeType.Element Then
                    Select Case reader.Name
                        Case "Record"
                            'Initialise Column Data
                            Call col_init(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat)
                            'Read XML data file
                            If col_201(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, reader) > 0 Then
                                ' The counter advances only when col_201 returns 1, so written
                                ' records fill slots 1, 2, 3 and so on without gaps.
                                counter = counter + 1
                                ' Output Column Data(Extended RC-Win)
                                Call col_170(datf1, datf2, dati1, dati2, resf, opt, ud, title, kei_mat, counter, 1)

                            End If
                    End Select
                End If
            Loop
        Catch
            ' FileClose(1) covers the case where col_170 failed while the output file was still
            ' open.
            counter = 0
            FileClose(1)
        End Try
        reader.Close()
        Return counter

    End Function

    ''' <summary>
    ''' Returns 1 at the Record end tag and 0 if the input ends first. Element names are remembered
    ''' in NodeName so the Text node that follows can be routed, and pos and XNode carry the
    ''' enclosing Place and sub-element context.
    ''' </summary>
    Private Function col_201(ByRef datf1() As Single, ByRef datf2(,) As Single, ByRef dati1() As Integer, _
                             ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, _
                             ByRef kei_mat() As Integer, ByRef reader As System.Xml.XmlTextReader) As Integer

        '*-----------------------------------*
        '  Read Column section data from XML file
        '*-----------------------------------*
        Dim Place As String

        Dim xtext As String
        Dim pos As Integer
        Dim Stl As Single() = New Single(7) {}
        Dim md As Integer()
        Dim sec_pl As Integer
        Dim sec_kd As Integer
        Dim icount As Integer
        Dim NodeName As String
        Dim XNode As Integer
        'Section Data common in P1,P2
        md = New Integer(1) {}
        ' pos -1 means outside any Place, so X/Y-indexed values are ignored until a Place named X
        ' or Y opens.
        pos = -1
        ' XNode is 1 inside アンカーボルト, 2 inside せん断補強用縦筋, and 0 elsewhere; several text fields
        ' change meaning by it.
        XNode = 0
        ' -1 marks a side with no 鉄骨 ID seen; the end-of-Record ladder tests for it.
        md(0) = -1
        md(1) = -1

        Try
            Do While reader.Read
                If reader.NodeType = System.Xml.XmlNodeType.Element Then
                    ' NodeName is kept after the element starts so the Text node that follows is
                    ' routed by the element it belongs to.
                    NodeName = reader.Name
                    Select Case NodeName
                        Case "Place"
                            Place = GetStrAttr(reader, "Name")
                            If Place = "X" Then
                                pos = 0
                            ElseIf Place = "Y" Then
                                pos = 1
                            Else
                                pos = -1
                            End If
                        ' The ID attribute is read on the start tag, before the element's text is
                        ' handled, so md(pos) is already set when the text branch tests it.
                        Case "鉄骨"
                            If pos <> -1 Then
                                md(pos) = GetIntAttr(reader, "ID")
                            End If

                        Case "アンカーボルト"
                            XNode = 1
                        Case "せん断補強用縦筋"
                            XNode = 2


                        Case "材料"
                            ' 材料 is only used inside アンカーボルト.
                            If XNode = 1 Then
                                opt(10) = GetIntAttr(reader, "ID")
                            End If

                        ' フープ筋径 is not gated by pos, so it fills the shared datf1(29) and opt(7)
                        ' wherever it appears.
                        Case "フープ筋径"
                            datf1(29) = GetFloatAttr(reader, "かぶり厚")
                            opt(7) = GetIntAttr(reader, "ID")


                    End Select
                ElseIf reader.NodeType = System.Xml.XmlNodeType.Text Then
                    xtext = reader.Value
                    Select Case NodeName
                        Case "Name"
                            title = xtext
                        Case "B"
                            ' For Place X, B goes to datf1(0); for Y it goes to datf1(14), because
                            ' pos*Dn1 is 0 or 14. The same offset is used for D, NL through QE,
                            ' and Lf.
                            If pos <> -1 Then datf1(pos * Dn1) = str_to_float(xtext)
                        Case "D"
                            If pos <> -1 Then datf1(pos * Dn1 + 1) = str_to_float(xtext)
                        Case "主筋"
                            ' Main bar data for X goes from dati1(0) and for Y from dati1(6).
                            If pos <> -1 Then get_bar_data1(xtext, bar_d_c, 10, dati1(pos * Sn1), sec_pl, opt(6))
                        Case "鉄骨"
                            If pos <> -1 And xtext <> "" Then
                                get_stl_memb(xtext, sec_kd, sec_pl, Stl, 0)
                                ' An ID below 5 (including the -1 "none seen" value) takes the
                                ' full copy; otherwise only four values go into row 0 of datf2.
                                If md(pos) < 5 Then
                                    dati2(2 + pos) = sec_pl
                                    ' Kinds 0 to 2 are stored as they are, and any higher kind is
                                    ' stored as 3.
                                    If sec_kd < 3 Then
                                        dati2(pos) = sec_kd
                                    Else
                                        dati2(pos) = 3
                                    End If
                                    For icount = 0 To 7
                                        datf2(pos, icount) = Stl(icount)
                                    Next
                                    ' After the copy, kind 16 is recorded as 5 for the
                                    ' end-of-Record ladder; other kinds are recorded as they are.
                                    If sec_kd = 16 Then
                                        md(pos) = 5
                                    Else
                                        md(pos) = sec_kd
                                    End If
                                Else
                                    ' Row 0 is used here whatever pos is, so a Y-side steel with
                                    ' ID of 5 or more writes over the X row.
                                    For icount = 0 To 3
                                        datf2(0, icount) = Stl(icount)
                                    Next
                                End If
                            End If
                        Case "NL"
                            If pos <> -1 Then datf1(3 + pos * Dn1) = str_to_float(xtext)
                        Case "ML"
                            If pos <> -1 Then datf1(5 + pos * Dn1) = str_to_float(xtext)
                        Case "QL"
                            If pos <> -1 Then datf1(7 + pos * Dn1) = str_to_float(xtext)
                        Case "NE"
                            If pos <> -1 Then datf1(4 + pos * Dn1) = str_to_float(xtext)
                        Case "ME"
                            If pos <> -1 Then datf1(6 + pos * Dn1) = str_to_float(xtext)
                        Case "QE"
                            If pos <> -1 Then datf1(8 + pos * Dn1) = str_to_float(xtext)
                        Case "Lf"
                            If pos <> -1 Then datf1(13 + pos * Dn1) = str_to_float(xtext)
                        Case "Bx"
                            ' Bx and By are read outside Place; By lands at 23, which is 9 plus
                            ' Dn1.
                            datf1(9) = str_to_float(xtext)
                        Case "By"
                            datf1(23) = str_to_float(xtext)
                        Case "Ax"
                            ' Ax and Ay are only taken inside アンカーボルト.
                            If XNode = 1 Then datf1(10) = str_to_float(xtext)
                        Case "Ay"
                            If XNode = 1 Then datf1(24) = str_to_float(xtext)
                        ' 径 sets opt(9) inside アンカーボルト and opt(6), looked up in bar_d_c, inside
                        ' せん断補強用縦筋.
                        Case "径"
                            If XNode = 1 Then
                                opt(9) = str_to_int(xtext, 0)
                            ElseIf XNode = 2 Then
                                opt(6) = get_list_index(xtext, bar_d_c, 10)
                            End If
                        ' Counts go to dati1(1) and (7) for XNode 1 and to dati1(2) and (8) for
                        ' XNode 2, that is, the same slots offset by Sn1 for Y.
                        Case "本数-X"
                            If XNode = 1 Then
                                dati1(1) = str_to_int(xtext, 0)
                            ElseIf XNode = 2 Then
                                dati1(2) = str_to_int(xtext, 0)
                            End If

                        Case "本数-Y"
                            If XNode = 1 Then
                                dati1(7) = str_to_int(xtext, 0)
                            ElseIf XNode = 2 Then
                                dati1(8) = str_to_int(xtext, 0)
                            End If

                        ' This overrides the col_init defaults of opt(8) and datf1(28).
                        Case "コンクリート材料"
                            get_concrete_data(xtext, opt(8), datf1(28))

                    End Select
                ElseIf reader.NodeType = System.Xml.XmlNodeType.EndElement Then
                    Select Case reader.Name
                        Case "Place"
                            pos = -1
                        Case "アンカーボルト", "せん断補強用縦筋"
                            XNode = 0
                        Case "Record"
                            ' The first matching rule wins. For example, with md(0)=5 and md(1)=2,
                            ' neither side is 6, 7 or -1, so opt(4) becomes 2. If no rule matches,
                            ' opt(4) keeps its 0.
                            If md(0) = 6 Or md(1) = 6 Then
                                opt(4) = 5
                            ElseIf md(0) = 7 Or md(1) = 7 Then
                                opt(4) = 6
                            ElseIf md(0) = -1 Then
                                opt(4) = 4
                            ElseIf md(1) = -1 Then
                                opt(4) = 3
                            ElseIf md(0) = 5 Then
                                opt(4) = 2
                            ElseIf md(1) = 5 Then
                                opt(4) = 1
                            End If
                            ' 1 is returned only when the Record end tag is reached; an XML error
                            ' is passed on, and any other exception returns 0.
                            Return 1
                    End Select
                End If
            Loop
        Catch ex As System.Xml.XmlException
            Throw
        Catch
            Return 0
        End Try

        ' Reached only when the reader ends inside a Record, so col_200 does not count or write
        ' it.
        Return 0
    End Function

    ''' <summary>
    ''' Fills the shared lookup tables and resets the shared state used by the other routines;
    ''' col_200 calls it once before reading.
    ''' </summary>
    Private Sub ext_def()
        ' bar_m_c holds 3 grades; bar_d_c and bar_at hold 11 entries each, paired by index, so
        ' bar_at(i) belongs to bar_d_c(i).
        bar_m_c(0) = "SD295"
        bar_m_c(1) = "SD345"
        bar_m_c(2) = "SD390"

        '鉄筋径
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

        '鉄筋の断面積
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

        '鉄骨
        stl_def()

        ' Control Data
        con_use = 21.0
        con_g = 24.0
        con_mat = 0

        ' Reserved Variables
        counter = 0     ' LoadCase Number
        ' These are shared variables, not col_200's local counter, which hides the shared one
        ' inside col_200.
        current = 0
        mode = 0        ' LoadCase selection
        t_count = 0

        ' col_170 uses datsize to place record n; datsize_old is only set here.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub
    ''' <summary>
    ''' Writes one record at slot n. Singles take 4 bytes and Shorts 2 bytes, so the fixed fields
    ''' after the title come to 504 bytes of Singles and 94 bytes of Shorts. The flag parameter is
    ''' not read.
    ''' </summary>
    Private Function col_170(ByVal datf1() As Single, ByVal datf2(,) As Single,
                          ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf(,) As Single, ByVal opt() As Integer, ByVal ud() As Integer, ByVal title As String,
                          ByVal kei_mat() As Integer, ByVal n As Integer,
                          Optional ByVal flag As Integer = 0) As Integer
        '****************************************************
        '   Output Column Initial data       Ver4, 050730
        '****************************************************
        Dim dati As Short
        Dim i, j As Integer

        ' The file is opened and closed for each record, so a failure stays inside one call, and
        ' col_200's Catch closes it.
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        ' Record n starts at byte (n-1)*datsize+1; for n=3 and datsize 649 that is byte 1299. The
        ' FilePut calls after it carry on from the current file position.
        title_fil(title, 0, ((n - 1) * datsize) + 1)
        ' Slots 37 down to 28 are written first, in that order.
        For i = Dn1max To Dn1maxOld + 1 Step -1
            FilePut(1, datf1(i))
        Next i

        For i = 0 To Dn1maxOld
            FilePut(1, datf1(i))
        Next i

        For i = 0 To 1
            For j = 0 To 7
                FilePut(1, datf2(i, j))
            Next
        Next

        ' Both rows of resf are written, 72 Singles in all.
        For i = 0 To 1
            For j = 0 To Rn
                FilePut(1, resf(i, j))
            Next j
        Next i

        ' Integer arrays are narrowed to Short one value at a time before writing, so each entry
        ' takes 2 bytes.
        For i = 0 To Sn1max
            dati = dati1(i)
            FilePut(1, dati)
        Next i

        For i = 0 To Sn2
            dati = dati2(i)
            FilePut(1, dati)
        Next i

        For i = 0 To Optmax
            dati = opt(i)
            FilePut(1, dati)
        Next i

        For i = 0 To 1
            dati = ud(i)
            FilePut(1, dati)
        Next

        ' Matrix Number Storage
        For i = 0 To 10
            ' 11 matrix numbers close the record.
            dati = kei_mat(i)
            FilePut(1, dati)
        Next i

        FileClose(1)
        Return 1
    End Function



    ''' <summary>
    ''' Sets the defaults for one record before col_201 runs. ud and kei_mat are not touched, so ud
    ''' keeps its initial zeros and kei_mat keeps the values from get_kei_mat.
    ''' </summary>
    Private Sub col_init(ByRef datf1() As Single, ByRef datf2(,) As Single, _
                           ByRef dati1() As Integer, ByRef dati2() As Integer, _
                         ByRef resf As Single(,), ByRef opt() As Integer, ByRef ud() As Integer, ByRef title As String, ByRef kei_mat() As Integer)
        '*****************************************************
        '   Initialize Column Data              Ver3, 041114
        '****************************************************
        Dim i, j As Integer

        ' Only slots 0 to 27 are cleared; col_201 writes no slot above 29.
        For i = 0 To Dn1maxOld
            datf1(i) = 0.0
        Next i

        'Concrete Strength
        datf1(28) = 21.0
        ' Slots 28 and 29 get defaults because col_201 only overwrites them when コンクリート材料 or フープ筋径
        ' appears.
        datf1(29) = 40.0
        For i = 0 To Sn1max
            ' i Mod 6 below 2 picks indices 0, 1, 6 and 7, which start at 2; the other slots, up
            ' to 11, start at 0.
            If (i Mod Sn1) < 2 Then
                dati1(i) = 2
            Else
                dati1(i) = 0
            End If
        Next i
        For i = 0 To 1
            For j = 0 To 7
                datf2(i, j) = 0.0
            Next
        Next

        For i = 0 To Sn2
            dati2(i) = 0
        Next
        For i = 0 To Optmax
            opt(i) = 0
        Next i

        ' These defaults hold unless col_201 overwrites opt(6) or opt(9) from 主筋 or 径.
        opt(1) = 1
        opt(2) = 1
        opt(6) = 4
        opt(9) = 20

        For i = 0 To 1
            For j = 0 To Rn
                resf(i, j) = 0.0
            Next j
        Next i

        ' A Record without a Name element is written with an empty title.
        title = ""

    End Sub
End Class
