''' <summary>
''' Imports design records from an XML file into a binary work file, one fixed-size slot per record.
''' base_a_200 drives the pass. It loads the bar and concrete lookup tables with ext_def. Then, for
''' each Record element, it resets a shared set of arrays with base_a_init, fills them from the
''' record's child elements with base_a_201, and writes them with base_a_170 to the slot given by
''' the running count. The same arrays are reused for every record, so the reset must come before
''' each parse.
''' </summary>
Public Class CBase_a

    ''' <summary>
    ''' DATA_BYTE becomes datsize, the slot stride used to place each record. Dn and Rn are top
    ''' indices, so datf holds 19 values and resf is 2 by 26.
    ''' </summary>
    Const Dn = 18, Rn = 25, DATA_BYTE_OLD = 347, DATA_BYTE = 387

    Function base_a_200() As Integer
        Dim datf(Dn) As Single
        Dim dati1(1) As Integer
        Dim dati2(11) As Integer
        Dim resf(1, Rn) As Single
        Dim ls(1) As Integer
        Dim resi(1, 1) As Integer
        Dim kei_mat(10) As Integer
        Dim title As String = ""
        Dim counter As Integer = 0
        Dim reader As New System.Xml.XmlTextReader(XmlFileName)
        ' Setting XmlResolver to Nothing stops the reader from resolving external resources such
        ' as a DTD named in the file.
        reader.XmlResolver = Nothing
        ' ext_def must run before parsing because get_bar_data1 matches text against bar_d_c,
        ' which ext_def fills.
        ext_def()
        get_kei_mat(kei_mat)
        Try
            Do While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        base_a_init(datf, dati1, dati2, resf, resi, ls, title, kei_mat)
                        ' Only a record whose closing tag was reached is counted. counter is
                        ' incremented before the write, so the first record goes to slot 1.
                        If base_a_201(datf, dati1, dati2, resf, resi, ls, title, kei_mat, reader) > 0 Then
                            counter += 1
                            base_a_170(datf, dati1, dati2, resf, resi, ls, title, kei_mat, counter, 1)
                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            ' An exception that reaches here, including an XmlException rethrown by base_a_201,
            ' makes the function return zero. File number 1 is closed in case base_a_170 left the
            ' work file open.
            counter = 0
            FileClose(1)
        End Try
        reader.Close()
        Return counter
    End Function

    ''' <summary>
    ''' Advances the shared reader through one record until its Record end tag, returning 1 there.
    ''' tag keeps the latest element name, so each Text node is assigned by its enclosing element.
    ''' Unknown tags are ignored, and missing ones keep base_a_init's defaults. Running out of input
    ''' first returns 0.
    ''' </summary>
    Function base_a_201(ByRef datf() As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef resi(,) As Integer, ByRef ls() As Integer, ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As Xml.XmlTextReader) As Integer
        Dim val As String
        Dim attr As Integer
        Dim tag As String
        Try
            Do While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    tag = reader.Name
                    ' The γ attribute is read from the element itself; any text under the same tag
                    ' then goes to get_concrete_data.
                    If tag = "コンクリート材料" Then datf(18) = GetFloatAttr(reader, "γ")
                ElseIf reader.NodeType = Xml.XmlNodeType.Text Then
                    val = reader.Value
                    Select Case tag
                        Case "Name"
                            title = val
                        Case "NL"
                            datf(0) = str_to_float(val)
                        Case "NE"
                            datf(1) = str_to_float(val)
                        Case "Lx"
                            datf(2) = str_to_float(val)
                        Case "Ly"
                            datf(3) = str_to_float(val)
                        Case "D1"
                            datf(4) = str_to_float(val)
                        Case "D2"
                            datf(5) = str_to_float(val)
                        Case "Ax"
                            datf(6) = str_to_float(val)
                        Case "Ay"
                            datf(7) = str_to_float(val)
                        Case "dt"
                            datf(8) = str_to_float(val)
                        Case "Df"
                            datf(9) = str_to_float(val)
                        Case "fe"
                            datf(10) = str_to_float(val)
                        Case "MLx"
                            datf(11) = str_to_float(val)
                        Case "MEx"
                            datf(12) = str_to_float(val)
                        Case "MLy"
                            datf(13) = str_to_float(val)
                        Case "MEy"
                            datf(14) = str_to_float(val)
                        Case "ex"
                            datf(15) = str_to_float(val)
                        Case "ey"
                            datf(16) = str_to_float(val)

                        Case "設計配筋-X"
                            get_bar_data1(val, bar_d_c, 11, dati1(0), attr, dati2(1))
                        Case "設計配筋-Y"
                            get_bar_data1(val, bar_d_c, 11, dati1(1), attr, dati2(2))
                        Case "コンクリート材料"
                            get_concrete_data(val, attr, datf(17))
                    End Select
                ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
                    If reader.Name = "Record" Then
                        Return 1
                    End If
                End If
            Loop
        Catch ex As System.Xml.XmlException
            ' Malformed XML aborts the whole import in base_a_200 rather than skipping one record.
            Throw
        Catch ex As Exception
            ' A record is counted only when its closing Record tag is reached; any other error
            ' returns 0.
            Return 0
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Fills shared tables: each bar_m_c name indexes a row of bar_ft, and each bar_d_c code pairs
    ''' with the bar_at value at the same index. con_use and con_g equal the defaults base_a_init
    ''' puts in datf(17) and datf(18).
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
        con_use = 21.0
        con_g = 24.0
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD
    End Sub

    ''' <summary>
    ''' Writes one record into slot n, opening and closing file number 1 around it. After title_fil,
    ''' each FilePut writes at the current position: 19 Singles, resf row by row, then 26 Shorts,
    ''' 336 bytes in all. Integers are narrowed to Short, so a value outside -32768 to 32767 throws.
    ''' </summary>
    Private Function base_a_170(ByVal datf() As Single, ByVal dati1() As Integer, ByVal dati2() As Integer, ByVal resf(,) As Single, ByVal resi(,) As Integer, ByVal ls() As Integer, ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer
        Dim i, j As Integer
        Dim sResult As Short
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        ' Binary positions are 1-based, so n = 3 with datsize 387 starts at 775.
        title_fil(title, 0, ((n - 1) * datsize + 1))
        For i = 0 To Dn
            FilePut(1, datf(i))
        Next i
        For i = 0 To 1
            For j = 0 To Rn
                FilePut(1, resf(i, j))
            Next j
        Next i
        For i = 0 To 1
            For j = 0 To 1
                sResult = resi(i, j)
                FilePut(1, sResult)
            Next j
        Next i
        sResult = dati1(0)
        FilePut(1, sResult)
        sResult = dati1(1)
        FilePut(1, sResult)
        sResult = ls(0)
        FilePut(1, sResult)
        sResult = ls(1)
        FilePut(1, sResult)
        For i = 0 To 10
            sResult = kei_mat(i)
            FilePut(1, sResult)
        Next i
        ' Packs two values as base-100 digits: 4 and 5 give 504. This decodes uniquely only while
        ' dati2(1) is below 100.
        sResult = dati2(1) + 100 * dati2(2)
        FilePut(1, sResult)
        ' Packs four decimal digits with dati2(3) lowest: 1, 0, 2, 3 give 3201, so each value must
        ' stay between 0 and 9.
        sResult = dati2(3) + 10 * dati2(4) + 100 * dati2(5) + 1000 * dati2(6)
        FilePut(1, sResult)
        For i = 7 To 11
            sResult = dati2(i)
            FilePut(1, sResult)
        Next i
        FileClose(1)
        Return 1
    End Function

    ''' <summary>
    ''' Clearing the reused arrays means a tag absent from one record cannot inherit the previous
    ''' record's value.
    ''' </summary>
    Private Sub base_a_init(ByRef datf() As Single, ByRef dati1() As Integer, ByRef dati2() As Integer, ByRef resf(,) As Single, ByRef resi(,) As Integer, ByRef ls() As Integer, ByRef title As String, ByRef kei_mat() As Integer)
        ' Records are read sequentially. Any exception, including a Short overflow in base_a_170,
        ' reports zero imported even though earlier records were already written to the work file.
        Dim i, j As Integer
        For i = 0 To Dn
            datf(i) = 0.0
        Next i
        ' Non-zero defaults: datf(17) and datf(18) mirror con_use and con_g. dati2(1) to dati2(3)
        ' start at 1, which base_a_170 packs as 101 and 1.
        datf(8) = 80 : datf(17) = 21.0 : datf(18) = 24.0
        dati1(0) = 0 : dati1(1) = 0
        For i = 0 To 11
            dati2(i) = 0
        Next i
        dati2(1) = 1 : dati2(2) = 1 : dati2(3) = 1
        For i = 0 To 1
            For j = 0 To Rn
                resf(i, j) = 0.0
            Next j
        Next i
        For i = 0 To 1
            For j = 0 To 1
                resi(i, j) = 0
            Next j
            ls(i) = 0
        Next i
        title = ""
    End Sub

End Class
