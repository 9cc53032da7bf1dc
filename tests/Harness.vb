' RC6Mod is shared state and the work files have fixed names, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs conversions the way Sub Main does and reads the data file back.
''' </summary>
Friend Module Harness

    ''' <summary>
    ''' A fresh path in the tests' own folder under the temp directory.
    ''' </summary>
    Function Scratch(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ToChartTests")
        Directory.CreateDirectory(folder)
        Scratch = Path.Combine(folder, name)
        File.Delete(Scratch)
    End Function

    ''' <summary>
    ''' Writes xml as the export, converts it into a data file with extension ext and returns the
    ''' data file's bytes (none when it was not written).
    ''' </summary>
    Function Run(ByVal ext As String, ByVal xml As String) As Byte()
        Dim data_file As String = Scratch("case" & ext)
        RC6Mod.XmlFileName = Scratch("ToChart.Xml")
        File.WriteAllText(RC6Mod.XmlFileName, xml)
        ToChart.ReadXml(data_file)
        If File.Exists(data_file) Then Return File.ReadAllBytes(data_file)
        Return New Byte() {}
    End Function

    Function Run(ByVal ext As String, ByVal xml As XElement) As Byte()
        Return Run(ext, xml.ToString())
    End Function

    Function F(ByVal data() As Byte, ByVal offset As Integer) As Single
        Return BitConverter.ToSingle(data, offset)
    End Function

    Function S(ByVal data() As Byte, ByVal offset As Integer) As Integer
        Return BitConverter.ToInt16(data, offset)
    End Function

    ''' <summary>
    ''' count bytes of Shift_JIS text from offset.
    ''' </summary>
    Function Sjis(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer) As String
        Return Encoding.GetEncoding(932).GetString(data, offset, count)
    End Function

    ''' <summary>
    ''' The title of the record that starts at offset, after its flag byte.
    ''' </summary>
    Function Title(ByVal data() As Byte, ByVal offset As Integer) As String
        Return Sjis(data, offset + 1, 50).TrimEnd()
    End Function

End Module
