Imports System.Data
Imports Xunit

''' <summary>
''' The tests cover DataConversion's moves between four forms of one table: a 2D object array, CSV
''' text, NCXML (nds/data/r/c with the value in v) and DataTable, and check that round trips give
''' back the original.
''' </summary>
Public Class DataConversionTests
    ''' <summary>
    ''' One value holds a comma, so CSV output must quote it, and each call builds a fresh array, so
    ''' no assertion sees data changed by another.
    ''' </summary>
    Private Shared Function Sample() As Object(,)
        Return New Object(,) {{"Region", "Sales"}, {"North", "120"}, {"South, East", "80"}}
    End Function

    <Fact>
    Public Sub EachConversionGivesTheOtherForm()
        Dim ncxml As String = DataConversion.convertArrayToNCXML(Sample())
        ' The header row is written like any other row; whether row 0 is a header is decided only
        ' when reading into a DataTable.
        Assert.Equal("<?xml version='1.0'?><nds><data><r><c v=""Region"" /><c v=""Sales"" /></r><r><c v=""North"" /><c v=""120"" /></r><r><c v=""South, East"" /><c v=""80"" /></r></data></nds>", ncxml)

        ' True turns the first row into column names, leaving two data rows, and the third
        ' argument names the table.
        Dim table As DataTable = DataConversion.convertNCXMLToDataTable(ncxml, True, "Sales")
        Assert.Equal("Sales", table.TableName)
        Assert.Equal("Region", table.Columns(0).ColumnName)
        Assert.Equal("South, East", table.Rows(1)("Region"))

        Dim csv As String = DataConversion.convertDataTableToCSV(table, True)
        ' Rows are joined with vbNewLine and no trailing newline, and only the value holding a
        ' comma is quoted.
        Assert.Equal("Region,Sales" & vbNewLine & "North,120" & vbNewLine & """South, East"",80", csv)
        Assert.Equal(ncxml, DataConversion.convertCSVToNCXML(csv))
        ' Assert.Equal compares 2D arrays element by element, so the CSV parser must strip the
        ' quotes it added.
        Assert.Equal(Sample(), DataConversion.convertCSVToArray(csv))
        Assert.Equal(Sample(), DataConversion.convertNCXMLToArray(ncxml))
        Assert.Equal(csv, DataConversion.convertNCXMLToCSV(ncxml))
        Assert.Equal(csv, DataConversion.convertArrayToCSV(Sample()))
        Assert.Equal(ncxml, DataConversion.convertDataTableToNCXML(table, True))
        Assert.Equal(Sample(), DataConversion.convertDataTableToArray(table, True))
        Assert.Equal("South, East", DataConversion.convertArrayToDataTable(Sample(), True).Rows(1)(0))
        Assert.Equal("80", DataConversion.convertCSVToDataTable(csv, True, "").Rows(1)("Sales"))
    End Sub

    <Fact>
    Public Sub DelimitersQuotingAndColumnNames()
        ' A value is quoted only when it holds the delimiter in use.
        Dim csv As String = DataConversion.convertArrayToCSV(Sample(), ";")
        ' With ";" as the delimiter, "South, East" holds no delimiter and is written bare.
        Assert.Equal("Region;Sales" & vbNewLine & "North;120" & vbNewLine & "South, East;80", csv)
        Assert.Equal("a;""b;c""", DataConversion.convertArrayToCSV(New Object(,) {{"a", "b;c"}}, ";"))
        Assert.Equal("b;c", DataConversion.convertCSVToArray("a;""b;c""", ";")(0, 1))
        ' Quotes guard a pipe delimiter the same way, leaving three cells.
        Assert.Equal(New Object(,) {{"a", "b|c", "d"}}, DataConversion.convertCSVToArray("a|""b|c""|d", "|"))
        ' An empty delimiter parses as a comma; blank lines are dropped from arrays and NCXML.
        Dim parsed As Object(,) = DataConversion.convertCSVToArray("x,""y,z""" & vbCrLf & vbCrLf & "1", "")
        ' The second row has only one value; the array keeps the first row's two columns and fills
        ' the gap with Nothing.
        Assert.Equal(New Object(,) {{"x", "y,z"}, {"1", Nothing}}, parsed)
        ' The leading and trailing CRLFs make blank lines, which are dropped, leaving one row.
        Assert.Equal("<?xml version='1.0'?><nds><data><r><c v=""1"" /></r></data></nds>", DataConversion.convertCSVToNCXML(vbCrLf & "1" & vbCrLf))
        ' Generated names: "C1" from NCXML, "Column 0" from arrays and CSV.
        Dim ncxml As String = "<nds><data><r><c v=""a"" /><c /></r><r><c v=""b"" /></r></data></nds>"
        ' With no header the second column is "C2", so generated names count from 1.
        Assert.Equal("C2", DataConversion.convertNCXMLToDataTable(ncxml, False).Columns(1).ColumnName)
        ' With a header, the empty c element gives the second column the name "2", its 1-based
        ' position.
        Assert.Equal("2", DataConversion.convertNCXMLToDataTable(ncxml, True).Columns(1).ColumnName)
        ' Array-based names count from 0, so the second column is "Column 1".
        Assert.Equal("Column 1", DataConversion.convertArrayToDataTable(Sample(), False).Columns(1).ColumnName)
        Assert.Equal("Column 0", DataConversion.convertCSVToDataTable("a,b", False, "").Columns(0).ColumnName)
        ' Lines end in CRLF, so splitting on CR isolates row 0; the c element without v becomes an
        ' empty field after the comma.
        Assert.Equal("a,", DataConversion.convertNCXMLToCSV(ncxml).Split(CChar(vbCr))(0))
        ' NCXML without a data element gives Nothing, not an empty array.
        Assert.Null(DataConversion.convertNCXMLToArray("<nds />"))
        ' Values and column names are escaped in NCXML, so they read back as they were.
        Dim marked As Object(,) = {{"Ben & Jerry", "<b>"}, {"3", "'4'"}}
        ncxml = DataConversion.convertArrayToNCXML(marked)
        ' &, < and quotes are escaped as XML entities on write, so every value reads back
        ' unchanged.
        Assert.Equal(marked, DataConversion.convertNCXMLToArray(ncxml))
        Assert.Equal(ncxml, DataConversion.convertCSVToNCXML(DataConversion.convertArrayToCSV(marked)))
        ' The same NCXML also comes through CSV and through DataTable, so escaping is identical on
        ' all three paths.
        Assert.Equal(ncxml, DataConversion.convertDataTableToNCXML(DataConversion.convertArrayToDataTable(marked, True), True))
    End Sub

    <Fact>
    Public Sub BadInputRaisesToolKitErrors()
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertNCXMLToCSV("<nds>"))
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertNCXMLToArray("not xml"))
        ' Two header cells named "a" would give duplicate DataTable column names, and the call
        ' throws.
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertNCXMLToDataTable("<nds><data><r><c v=""a"" /><c v=""a"" /></r></data></nds>", True))
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertArrayToNCXML(Nothing))
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertDataTableToCSV(Nothing, True))
        ' A Nothing cell cannot be written to CSV.
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertArrayToCSV(New Object(,) {{Nothing}}))
        ' The text has one field before the CR and two after it; with headers off, the conversion
        ' throws.
        Assert.Throws(Of NSToolKitException)(Function() DataConversion.convertCSVToDataTable("a" & vbCr & "b,c", False, ""))
    End Sub
End Class
