''' <summary>
''' Shared state and helpers of the converter classes: the tables each ext_def fills, the text
''' parsers of the XML values, and the writers of the work file (file number 1) and data file.
''' </summary>
Module RC6Mod

    Public Const FUNC_OK As Integer = 1
    Public Const FUNC_NG As Integer = 0

    Public XmlFileName As String
    Public FilWrk As String
    Public FilTmp As String

    ''' <summary>
    ''' RC_S is the family of the data file: 0 for .R, 1 for .S and 2 for .P.
    ''' </summary>
    Public RC_S As Integer
    Public job_id As Integer
    Public counter As Integer
    Public current As Integer
    Public mode As Integer
    Public t_count As Integer
    Public datsize As Integer
    Public datsize_old As Integer

    Public bar_m_c(2) As String
    Public bar_d_c(10) As String
    Public kei(8) As String
    Public blt_c(4) As String
    Public bar_ft(2, 1) As Single
    Public bar_at(10) As Single

    Public con_use As Single
    Public con_g As Single
    Public con_mat As Integer

    ''' <summary>
    ''' Steel shape names by shape code, filled by stl_def and stl_def_add.
    ''' </summary>
    Private stl_c(16) As String

    Public Function GetIntAttr(ByVal reader As System.Xml.XmlReader, ByVal name As String) As Integer
        GetIntAttr = str_to_int(reader.GetAttribute(name), 0)
    End Function

    Public Function GetFloatAttr(ByVal reader As System.Xml.XmlReader, ByVal name As String) As Single
        GetFloatAttr = str_to_float(reader.GetAttribute(name))
    End Function

    Public Function GetStrAttr(ByVal reader As System.Xml.XmlReader, ByVal name As String) As String
        GetStrAttr = reader.GetAttribute(name) & ""
    End Function

    ''' <summary>
    ''' The number at the start of text, 0 when there is none.
    ''' </summary>
    Public Function str_to_float(ByVal text As String) As Single
        str_to_float = Val(text & "")
    End Function

    Public Function str_to_int(ByVal text As String, ByVal def As Integer) As Integer
        If IsNumeric(text) Then
            str_to_int = CInt(Val(text))
        Else
            str_to_int = def
        End If
    End Function

    ''' <summary>
    ''' Splits text at the first delim. pos is its 0-based index, or -1 when it is absent, and then
    ''' left is the whole text and right is "".
    ''' </summary>
    Public Sub get_sub_string(ByVal text As String, ByVal delim As String, ByRef left As String, ByRef right As String, ByRef pos As Integer)
        pos = InStr(text, delim) - 1
        If pos < 0 Then
            left = text
            right = ""
        Else
            left = Mid(text, 1, pos)
            right = Mid(text, pos + Len(delim) + 1)
        End If
    End Sub

    ''' <summary>
    ''' The index, 0 to n but never past the list's end, whose entry equals text (both trimmed);
    ''' -1 when there is none.
    ''' </summary>
    Public Function get_list_index(ByVal text As String, ByVal list() As String, ByVal n As Integer) As Integer
        Dim i As Integer
        For i = 0 To System.Math.Min(n, UBound(list))
            If Trim(list(i)) = Trim(text) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Main bars "4-D25", or in two layers "4/2-D25": cnt1 = 4, cnt2 = 2 (0 without "/"), idx =
    ''' the index of the bar name, unchanged when the name is not in the list.
    ''' </summary>
    Public Sub get_bar_data1(ByVal text As String, ByVal list() As String, ByVal n As Integer, ByRef cnt1 As Integer, ByRef cnt2 As Integer, ByRef idx As Integer)
        Dim head As String = Nothing, name As String = Nothing
        Dim layer1 As String = Nothing, layer2 As String = Nothing
        Dim pos As Integer

        get_sub_string(text, "-", head, name, pos)
        If pos < 0 Then
            name = text
        Else
            get_sub_string(head, "/", layer1, layer2, pos)
            cnt1 = str_to_int(layer1, cnt1)
            cnt2 = str_to_int(layer2, 0)
        End If
        pos = get_list_index(name, list, n)
        If pos >= 0 Then idx = pos
    End Sub

    ''' <summary>
    ''' Hoops, stirrups and wall bars "2-D13@100", "D10@200" or "D10D13@200": cnt = the number
    ''' before "-" (unchanged without one), idx = the index of the name, pitch = the number after
    ''' "@".
    ''' </summary>
    Public Sub get_bar_data2(ByVal text As String, ByVal list() As String, ByVal n As Integer, ByRef cnt As Integer, ByRef idx As Integer, ByRef pitch As Integer)
        Dim head As String = Nothing, rest As String = Nothing
        Dim pos As Integer

        get_sub_string(text, "-", head, rest, pos)
        If pos < 0 Then
            rest = text
        Else
            cnt = str_to_int(head, cnt)
        End If
        get_sub_string(rest, "@", head, rest, pos)
        If pos >= 0 Then pitch = str_to_int(rest, pitch)
        pos = get_list_index(head, list, n)
        If pos >= 0 Then idx = pos
    End Sub

    ''' <summary>
    ''' Concrete "Fc24", "FC21" or "24": fc is its number, or con_use without one. mat is con_mat
    ''' when fc equals con_use, else 1 (special concrete).
    ''' </summary>
    Public Sub get_concrete_data(ByVal text As String, ByRef mat As Integer, ByRef fc As Single)
        Dim number As System.Text.RegularExpressions.Match

        number = System.Text.RegularExpressions.Regex.Match(text & "", "[0-9.]+")
        If number.Success Then
            fc = str_to_float(number.Value)
        Else
            fc = con_use
        End If
        If fc = con_use Then
            mat = con_mat
        Else
            mat = 1
        End If
    End Sub

    ''' <summary>
    ''' The grade (index in bar_m_c) of each bar size of bar_d_c, from the KEI_ALL element outside
    ''' any Record: 11 grade names separated by commas. What is missing or unknown gives 0.
    ''' </summary>
    Public Sub get_kei_mat(ByRef kei_mat() As Integer)
        Dim names() As String = New String() {}
        Dim in_record As Boolean = False
        Dim i As Integer
        Dim reader As New System.Xml.XmlTextReader(XmlFileName)
        reader.XmlResolver = Nothing

        Try
            Do While reader.Read()
                If reader.NodeType = System.Xml.XmlNodeType.EndElement And reader.Name = "Record" Then
                    in_record = False
                ElseIf reader.NodeType = System.Xml.XmlNodeType.Element And Not in_record Then
                    If reader.Name = "Record" Then
                        in_record = Not reader.IsEmptyElement
                    ElseIf reader.Name = "KEI_ALL" Then
                        names = reader.ReadElementContentAsString().Split(","c)
                        Exit Do
                    End If
                End If
            Loop
        Catch
        End Try
        reader.Close()

        For i = 0 To UBound(kei_mat)
            kei_mat(i) = 0
            If i <= UBound(names) Then kei_mat(i) = System.Math.Max(0, get_list_index(names(i), bar_m_c, 2))
        Next
    End Sub

    Public Sub stl_def()
        ReDim stl_c(16)
        stl_c(0) = "H"
        stl_c(1) = "BH"
        stl_c(2) = "□"
        stl_c(3) = "○"
        stl_c(9) = "L"
        stl_c(15) = "T"
        stl_c(16) = "+"

        blt_c(0) = "M16"
        blt_c(1) = "M20"
        blt_c(2) = "M22"
        blt_c(3) = "M24"
        blt_c(4) = "M27"
    End Sub

    ''' <summary>
    ''' Adds the cold-formed column tubes.
    ''' </summary>
    Public Sub stl_def_add()
        stl_c(13) = "BCR"
        stl_c(14) = "BCP"
    End Sub

    ''' <summary>
    ''' Steel member "H-400x200x8x13": num = the shape code (-1 when unknown), dat = the sizes (0
    ''' past those given), cnt = how many sizes were given. flag does not change the parse.
    ''' </summary>
    Public Sub get_stl_memb(ByVal text As String, ByRef num As Integer, ByRef cnt As Integer, ByRef dat() As Single, ByVal flag As Integer)
        Dim shape As String = Nothing, sizes As String = Nothing, size As String = Nothing
        Dim pos As Integer

        get_sub_string(text, "-", shape, sizes, pos)
        num = System.Array.IndexOf(stl_c, Trim(shape))
        cnt = 0
        System.Array.Clear(dat, 0, dat.Length)
        Do While sizes <> "" And cnt <= UBound(dat)
            get_sub_string(sizes, "x", size, sizes, pos)
            dat(cnt) = str_to_float(size)
            cnt += 1
        Loop
    End Sub

    ''' <summary>
    ''' Names the work and temporary files in the temp directory by family and job, e.g.
    ''' ToChartR02.wrk for .R02.
    ''' </summary>
    Public Sub get_file_name()
        Dim name As String = "ToChart" & Mid("RSP", RC_S + 1, 1) & Format(job_id, "00")

        FilWrk = System.IO.Path.Combine(System.IO.Path.GetTempPath(), name & ".wrk")
        FilTmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), name & ".tmp")
    End Sub

    ''' <summary>
    ''' Writes flag as one byte at byte pos of file 1, then the title in 50 bytes of Shift_JIS.
    ''' </summary>
    Public Sub title_fil(ByVal title As String, ByVal flag As Integer, ByVal pos As Integer)
        FilePut(1, CByte(flag), pos)
        FilePut(1, sjis_field(title, 50))
    End Sub

    ''' <summary>
    ''' Writes flag as one byte at the current position of file 1, then the name in 4 bytes.
    ''' </summary>
    Public Sub name_fil(ByVal name As String, ByVal flag As Integer)
        FilePut(1, CByte(flag))
        FilePut(1, sjis_field(name, 4))
    End Sub

    ''' <summary>
    ''' text in Shift_JIS, cut or padded with spaces to size bytes without splitting a character.
    ''' </summary>
    Private Function sjis_field(ByVal text As String, ByVal size As Integer) As Byte()
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
        Dim field() As Byte = sjis.GetBytes(Space(size))
        Dim code() As Byte
        Dim used As Integer = 0

        For Each c As Char In text & ""
            code = sjis.GetBytes(c)
            If used + code.Length > size Then Exit For
            code.CopyTo(field, used)
            used += code.Length
        Next
        sjis_field = field
    End Function

    ''' <summary>
    ''' Replaces data_file with the first counter records of the work file. With no record it is
    ''' left as it was.
    ''' </summary>
    Public Sub write_data(ByVal data_file As String, ByVal flag As Integer)
        Dim data() As Byte

        If counter <= 0 Then Exit Sub
        data = System.IO.File.ReadAllBytes(FilWrk)
        ReDim Preserve data(counter * datsize - 1)
        System.IO.File.WriteAllBytes(data_file, data)
    End Sub

    ''' <summary>
    ''' The record count becomes the exit code for the program that started ToChart.
    ''' </summary>
    Public Sub set_result()
        System.Environment.ExitCode = counter
    End Sub

    Public Sub err_200(ByVal message As String, ByVal code As Integer)
        MsgBox(message, MsgBoxStyle.Critical, "ToChart")
        System.Environment.ExitCode = code
    End Sub

End Module
