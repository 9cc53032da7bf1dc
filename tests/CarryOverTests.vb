''' <summary>
''' Values stay in their own record and in their own place.
''' </summary>
Public Class CarryOverTests

    <Fact>
    Public Sub BeamMainBarsAfterTheXBarsAreIgnored()
        ' Offsets are counted from the start of the data file, so G1 begins at 0 and G2 at 579.
        ' Offset 513 holds the bar index, 5 for D25 as in R02_Beam, so the later 3-D29 did not
        ' replace it.
        Dim b() As Byte = Run(".R02", <Data><Record><Name>G1</Name>
                                          <X形配筋><主筋>2-D25</主筋></X形配筋><主筋>3-D29</主筋></Record>
                                          <Record><Name>G2</Name><X形配筋/></Record></Data>)

        ' The X bars' count and size, and a record whose last element is X形配筋 still ends.
        Assert.Equal({2, 5}, {S(b, 557), S(b, 513)})
        Assert.Equal(2 * 579, b.Length)
    End Sub

    <Fact>
    Public Sub ColumnBaseHoopPitchStaysInItsPlace()
        Dim b() As Byte = Run(".P04", <Data><Record><Name>B1</Name>
                                          <Place Name="X"><HOOP>2-D13@100</HOOP></Place>
                                          <Place Name="Y"><HOOP>2-D13@150</HOOP></Place></Record></Data>)

        ' 591 is X's hoop pitch, as in P04_SrcColumnBaseEmbedded; Y's 150 must go to 603 and not
        ' overwrite X's 100.
        Assert.Equal({100, 150}, {S(b, 591), S(b, 603)})
    End Sub

    <Fact>
    Public Sub SrcColumnNStaysInItsPlace()
        Dim b() As Byte = Run(".P02", <Data><Record><Name>C1</Name>
                                          <Place Name="X"><n>1.5</n></Place>
                                          <Place Name="Y"><n>3</n></Place></Record></Data>)

        ' X's n is at 139 and Y's at 195, 56 bytes further on.
        Assert.Equal(New Single() {1.5, 3}, {F(b, 139), F(b, 195)})
    End Sub

    <Fact>
    Public Sub SteelColumnSizesAreClearedForTheNextRecord()
        ' The second record starts at 451 and has no 部材, so its fourth size must read 0 rather
        ' than S1's 13.
        Dim b() As Byte = Run(".S07", <Data><Record><Name>S1</Name><Place Name="X"><部材>H-400x200x8x13</部材></Place></Record>
                                          <Record><Name>S2</Name></Record></Data>)

        ' The flange thickness, the fourth size.
        Assert.Equal(New Single() {13, 0}, {F(b, 151), F(b, 451 + 151)})
    End Sub

    <Fact>
    Public Sub AnchorBoltLengthIsClearedForTheNextRecord()
        Dim b() As Byte = Run(".S08", <Data><Record><Name>S1</Name><アンカーボルト><L>600</L></アンカーボルト></Record>
                                          <Record><Name>S2</Name></Record></Data>)

        ' S2 starts at 269; its bolt length must read 0 rather than S1's 600.
        Assert.Equal({600, 0}, {S(b, 267), S(b, 269 + 267)})
    End Sub

    <Fact>
    Public Sub SrcWallTitleIsClearedForTheNextRecord()
        Dim b() As Byte = Run(".P06", <Data><Record><Name>W1</Name></Record><Record><t>180</t></Record></Data>)

        Assert.Equal("W1", Title(b, 0))
        ' The second record has no Name, and Title trims the space padding, so an empty result
        ' means W1 was not carried over.
        Assert.Equal("", Title(b, 413))
    End Sub

End Class
