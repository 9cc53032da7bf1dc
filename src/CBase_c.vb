' Reads each Record element from the XML file named by XmlFileName and stores it as a fixed-layout
' binary record in the work file FilWrk. base_c_200 drives the process. It first loads the shared
' bar and concrete tables with ext_def and fetches kei_mat once. Then, for every Record,
' base_c_init resets the buffers, base_c_201 fills them from the XML, and base_c_170 writes them
' at slot counter. The buffers are local arrays passed by reference between these steps, while the
' bar tables, counters and datsize are shared fields declared outside this class. The result is
' the number of records written, or 0 after any exception.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports System.Xml

Public Class CBase_c

    ''' <summary>
    ''' Dn and Rn are upper bounds, so datf holds 22 Singles and each of the two rows of resf holds
    ''' 22 Singles.
    ''' </summary>
    Private Const Dn As Integer = 21
    Private Const Rn As Integer = 21
    ''' <summary>
    ''' ext_def stores DATA_BYTE in datsize, the stride between records. The fields base_c_170
    ''' writes after the title take 318 bytes: 88 for datf, 176 for resf, 8 for resi, 4 for dati1, 4
    ''' for ls, 22 for kei_mat and 16 for the packed shorts.
    ''' </summary>
    Private Const DATA_BYTE_OLD As Integer = 329
    Private Const DATA_BYTE As Integer = 369

    Public Function base_c_200() As Integer
        Dim datf(Dn) As Single
        Dim dati1(1) As Integer
        Dim dati2(11) As Integer
        Dim resf(1, Rn) As Single
        Dim resi(1, 1) As Integer
        Dim ls(1) As Integer
        Dim kei_mat(10) As Integer
        Dim counter As Integer
        Dim reader As XmlTextReader
        Dim title As String

        counter = 0
        reader = New XmlTextReader(XmlFileName)
        ' Clearing the resolver stops the reader from fetching external DTDs or entities that the
        ' file refers to.
        reader.XmlResolver = Nothing

        ' ext_def must run first. base_c_201 hands bar_d_c to get_bar_data1, and bar_d_c is only
        ' filled there. base_c_170 also needs datsize set before it computes offsets.
        Call ext_def()

        ' kei_mat is read once per call, and base_c_init leaves it alone, so every record written
        ' carries the same 11 values.
        Call get_kei_mat(kei_mat)

        Try
            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then

                        ' Each Record starts from defaults, so values from the previous record
                        ' never carry over into one whose XML omits a tag.
                        Call base_c_init(datf, dati1, dati2, resf, resi, ls, title, kei_mat)

                        ' base_c_201 consumes the reader up to the matching Record end tag, so the
                        ' outer loop resumes after it. counter is raised before the write, which
                        ' makes slots 1-based: the third good record goes to offset (3 - 1) * 369
                        ' + 1 = 739.
                        If base_c_201(datf, dati1, dati2, resf, resi, ls, title, kei_mat, reader) > 0 Then
                            counter = counter + 1                       '読み込み数
                            Call base_c_170(datf, dati1, dati2, resf, resi, ls, title, kei_mat, counter, 1)
                        End If

                    End If
                End If
            Loop
        Catch
            ' Any exception lands here, including an XmlException rethrown by base_c_201 or an
            ' overflow while base_c_170 narrows values to Short. The result becomes 0, but records
            ' already written stay in the file. File number 1 is closed in case the failure hit
            ' mid-write.
            counter = 0
            FileClose(1)
        End Try

        reader.Close()

        base_c_200 = counter

    End Function

    ''' <summary>
    ''' Returns 1 on this Record's end tag. It returns 0 if the input ends first or a non-XML
    ''' exception occurs, and an XmlException propagates so the whole read is aborted.
    ''' </summary>
    Private Function base_c_201(ByRef datf() As Single,
                                    ByRef dati1() As Integer,
                                    ByRef dati2() As Integer,
                                    ByRef resf(,) As Single,
                                    ByRef resi(,) As Integer,
                                    ByRef ls() As Integer,
                                    ByRef title As String,
                                    ByRef kei_mat() As Integer,
                                    ByRef reader As XmlTextReader) As Integer

        Dim data, name As String
        Dim i1 As Integer

        Try
            Do While reader.Read()

                If reader.NodeType = XmlNodeType.Element Then
                    ' name keeps the last start tag seen and is not cleared on end tags, so each
                    ' text node is assigned by the element most recently opened.
                    name = reader.Name

                    Select Case name
                        Case "杭本数"

                            ' The pile count comes from the ID attribute at the element start, not
                            ' from text content. It stays 1 from base_c_init if the tag is absent.
                            dati2(4) = GetIntAttr(reader, "ID")

                        Case "コンクリート材料"

                            ' This tag is handled twice: its γ attribute here fills datf(21), and
                            ' its text content below fills datf(20) through get_concrete_data.
                            datf(21) = GetFloatAttr(reader, "γ")

                    End Select

                ElseIf reader.NodeType = XmlNodeType.Text Then
                    data = reader.Value

                    Select Case name
                        Case "Name"

                            title = data

                        Case "杭径"

                            datf(0) = str_to_float(data)

                        Case "NL"

                            datf(2) = str_to_float(data)

                        Case "NE"

                            datf(3) = str_to_float(data)

                        Case "Px"

                            datf(4) = str_to_float(data)

                        Case "Ex"

                            datf(5) = str_to_float(data)

                        Case "Py"

                            datf(6) = str_to_float(data)

                        Case "Ey"

                            datf(7) = str_to_float(data)

                        Case "Ax"

                            datf(8) = str_to_float(data)

                        Case "Ay"

                            datf(9) = str_to_float(data)

                        Case "D1"

                            datf(10) = str_to_float(data)

                        Case "D2"

                            datf(11) = str_to_float(data)

                        Case "dt"

                            datf(12) = str_to_float(data)

                        Case "Df"

                            datf(13) = str_to_float(data)

                        Case "MLx"

                            datf(14) = str_to_float(data)

                        Case "MEx"

                            datf(15) = str_to_float(data)

                        Case "MLy"

                            datf(16) = str_to_float(data)

                        Case "MEy"

                            datf(17) = str_to_float(data)

                        Case "ex"

                            datf(18) = str_to_float(data)

                        Case "ey"

                            datf(19) = str_to_float(data)

                        Case "設計配筋-X"

                            ' i1 is a scratch output that is overwritten by both bar calls and by
                            ' get_concrete_data. Only the dati1 and dati2 entries are kept: X
                            ' fills dati1(0) and dati2(1), Y fills dati1(1) and dati2(2).
                            Call get_bar_data1(data, bar_d_c, 11, dati1(0), i1, dati2(1))

                        Case "設計配筋-Y"

                            Call get_bar_data1(data, bar_d_c, 11, dati1(1), i1, dati2(2))

                        Case "コンクリート材料"

                            Call get_concrete_data(data, i1, datf(20))

                    End Select

                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.Name = "Record" Then
                        base_c_201 = 1
                        Exit Function
                    End If
                End If

            Loop
        Catch ex As XmlException
            ' Rethrowing lets the handler in base_c_200 zero the whole count for malformed XML,
            ' whereas any other failure only drops the current record.
            Throw
        Catch
            base_c_201 = 0
            Exit Function
        End Try

        ' Reached when the document ends before this Record closes, so a truncated final record is
        ' not written.
        base_c_201 = 0

    End Function

    ''' <summary>
    ''' Loads the shared lookup tables and resets shared counters before a read. bar_d_c and bar_at
    ''' are parallel by index, so bar_d_c(5) "D25" pairs with bar_at(5) 5.07. The rows of bar_ft
    ''' follow the order of bar_m_c.
    ''' </summary>
    Private Sub ext_def()

        bar_m_c(0) = "SD295"
        bar_m_c(1) = "SD345"
        bar_m_c(2) = "SD390"

        bar_ft(0, 0) = 2000
        bar_ft(0, 1) = 3000

        bar_ft(1, 0) = 2200
        bar_ft(1, 1) = 3500

        bar_ft(2, 0) = 2200
        bar_ft(2, 1) = 4000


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

        con_use = 21 'コンクリートの設計基準強度
        con_g = 24 'コンクリート材料単位重量( kN/m3 ) 
        con_mat = 0 'コンクリート材料インデックス

        ' These fields are not declared in this class, so resetting them changes state that every
        ' other caller sees.
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

    ''' <summary>
    ''' Opens the work file, has title_fil handle the title at (n - 1) * datsize + 1, then writes
    ''' the fields in a fixed order. Each FilePut without a record number continues from the current
    ''' file position, so the order here is the record layout. Failures raise rather than return 0.
    ''' </summary>
    Private Function base_c_170(ByVal datf() As Single,
                                ByVal dati1() As Integer,
                                ByVal dati2() As Integer,
                                ByVal resf(,) As Single,
                                ByVal resi(,) As Integer,
                                ByVal ls() As Integer,
                                ByVal title As String,
                                ByVal kei_mat() As Integer,
                                ByVal n As Integer,
                                Optional ByVal flag As Integer = 0) As Integer

        Dim i, j As Integer
        Dim cntr As Short

        Dim wki As Short
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For j = 0 To Dn
            FilePut(1, datf(j))
        Next

        For i = 0 To 1
            For j = 0 To Rn
                FilePut(1, resf(i, j))
            Next
        Next

        For i = 0 To 1
            For j = 0 To 1
                ' Integers are narrowed to 2-byte Shorts. With Option Strict Off this happens
                ' implicitly, and a value outside -32768 to 32767 throws OverflowException.
                wki = resi(i, j)
                FilePut(1, wki)
            Next
        Next

        wki = dati1(0)
        FilePut(1, wki)

        wki = dati1(1)
        FilePut(1, wki)

        wki = ls(0)
        FilePut(1, wki)

        wki = ls(1)
        FilePut(1, wki)

        For j = 0 To 10
            wki = kei_mat(j)
            FilePut(1, wki)
        Next

        ' Packs the X and Y outputs into one Short. For example, dati2(1) = 3 and dati2(2) = 5
        ' give 3 + 5 * 100 = 503, and the defaults 1 and 1 give 101.
        cntr = dati2(1) + dati2(2) * 100
        FilePut(1, cntr)

        ' Uses the same packing with weights 1, 10 and 100, so the defaults 1, 0 and 0 give 1.
        cntr = dati2(3) + dati2(5) * 10 + dati2(6) * 100
        FilePut(1, cntr)

        cntr = dati2(4)
        FilePut(1, cntr)

        For j = 7 To 11
            cntr = dati2(j)
            FilePut(1, cntr)
        Next

        FileClose(1)

        base_c_170 = 1


    End Function

    ''' <summary>
    ''' Zeroes every buffer except datf(12) = 80, datf(20) = 21 and datf(21) = 24, the latter two
    ''' matching con_use and con_g in ext_def. dati2(1) to dati2(4) are set to 1. kei_mat is passed
    ''' in but left untouched.
    ''' </summary>
    Private Sub base_c_init(ByRef datf() As Single,
                                ByRef dati1() As Integer,
                                ByRef dati2() As Integer,
                                ByRef resf(,) As Single,
                                ByRef resi(,) As Integer,
                                ByRef ls() As Integer,
                                ByRef title As String,
                                ByRef kei_mat() As Integer)

        Dim i, j As Integer

        For i = 0 To Dn
            datf(i) = 0
        Next

        datf(12) = 80
        datf(20) = 21
        datf(21) = 24

        dati1(0) = 0
        dati1(1) = 0

        For i = 0 To 11
            dati2(i) = 0
        Next

        dati2(1) = 1
        dati2(2) = 1
        dati2(3) = 1
        dati2(4) = 1
        dati2(5) = 0

        For i = 0 To 1
            For j = 0 To Rn
                resf(i, j) = 0
            Next
        Next

        For i = 0 To 1
            For j = 0 To 1
                resi(i, j) = 0
            Next
            ls(i) = 0
        Next

        title = ""

    End Sub

End Class
