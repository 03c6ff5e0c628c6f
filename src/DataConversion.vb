Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports System.IO
Imports System.Data
Imports System.Text.RegularExpressions


''' <summary>
''' This class defines the various members that can be used to retrieve Net Commander
''' data or convert from various object types to either NCXML or another object.  Members
''' of this class can be used to retrieve data from a query or derived from an array,
''' dataset, datatable, or other datasource object that can be used in .NET.
''' </summary>
Public Class DataConversion

    ''' <summary>
    ''' This function converts a two-dimensional object array to a .NET DataTable object.  
    ''' By default, the table is limited to a maximum of 28 characters for Excel worksheet 
    ''' compatibility.
    ''' </summary>
    ''' <param name="array">The two dimensional object array.</param>
    ''' <param name="firstRowIsColumnNames">Set True to indicate the first row of data is 
    ''' to be used as the column names, or False to indicate to generate column names.</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>This function generates a System.Data.DataTable class.  This function is
    ''' used to geenrate DataTables that are then used in the NetCharts() class.
    ''' </remarks>
    Shared Function convertArrayToDataTable( _
        ByVal array(,) As Object, _
        ByVal firstRowIsColumnNames As Boolean) As System.Data.DataTable

        Return convertArrayToDataTable( _
            array, firstRowIsColumnNames, NSToolKit.TABLE_NAME_DEFAULT)
    End Function


    ''' <summary>
    ''' This function converts a two-dimensional object array to a .NET DataTable object.
    ''' </summary>
    ''' <param name="array">The two dimensional object array.</param>
    ''' <param name="firstRowIsColumnNames">Set True to indicate the first row of data is 
    ''' to be used as the column names, or False to indicate to generate column names.</param>
    ''' <param name="tableName">The name to be given to the generated data table.  This 
    ''' name is used internally and must be a valid name.  See System.Data.DataTable<br/><br/>
    ''' Set to empty-string ("") to use the default name.</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>This function generates a System.Data.DataTable class.  This function is
    ''' used to geenrate DataTables that are then used in the NetCharts() class.  By default,
    ''' the table is limited to a maximum of 28 characters for Excel worksheet compatibility.
    ''' </remarks>
    Shared Function convertArrayToDataTable( _
        ByVal array(,) As Object, _
        ByVal firstRowIsColumnNames As Boolean, _
        ByVal tableName As String) As System.Data.DataTable

        ' Only a Nothing array is rejected here. tableName must also not be Nothing; an empty
        ' string selects NSToolKit.TABLE_NAME_DEFAULT.
        If (IsNothing(array)) Then
            Throw New NSToolKitException( _
                "convertArrayToDataTable: Invalid data set.")
        End If

        'if name not provided, use our default...
        If (tableName.Length = 0) Then
            tableName = NSToolKit.TABLE_NAME_DEFAULT
        End If

        'create and load the datatable...
        Dim dtOut As New System.Data.DataTable(tableName)
        Try
            Dim firstDataRow As Integer
            If (firstRowIsColumnNames = True) Then
                'add column names to the DataTable...
                For i As Integer = array.GetLowerBound(1) To array.GetUpperBound(1)
                    Dim newSingleColumn As New System.Data.DataColumn
                    ' Every column is typed String, whatever the element types of the array are.
                    newSingleColumn.DataType = System.Type.GetType("System.String")
                    ' Names are read from row 0, and a duplicate name makes Columns.Add throw,
                    ' surfacing as NSToolKitException.
                    newSingleColumn.ColumnName = CStr(array(0, i))
                    newSingleColumn.AutoIncrement = False
                    newSingleColumn.Caption = CStr(array(0, i))
                    newSingleColumn.ReadOnly = False
                    newSingleColumn.Unique = False
                    ' Add the column to the table.
                    dtOut.Columns.Add(newSingleColumn)
                Next
            Else
                For i As Integer = array.GetLowerBound(1) To array.GetUpperBound(1)
                    Dim newSingleColumn As New System.Data.DataColumn
                    newSingleColumn.DataType = System.Type.GetType("System.String")
                    ' Generated names use the array index, so a zero-based array gives "Column 0",
                    ' "Column 1", and so on.
                    newSingleColumn.ColumnName = "Column " & i
                    newSingleColumn.AutoIncrement = False
                    newSingleColumn.Caption = "Column " & i
                    newSingleColumn.ReadOnly = False
                    newSingleColumn.Unique = False
                    dtOut.Columns.Add(newSingleColumn)
                Next
            End If

            'insert the data rows...
            firstDataRow = IIf(firstRowIsColumnNames = True, 1, 0)
            For i As Integer = firstDataRow To array.GetUpperBound(0)
                Dim tempDataRow As System.Data.DataRow = dtOut.NewRow()

                For j As Integer = array.GetLowerBound(1) To array.GetUpperBound(1)
                    ' Cell j goes to column j, so the second dimension is expected to start at 0.
                    tempDataRow(j) = array(i, j)
                Next
                dtOut.Rows.Add(tempDataRow)
            Next

            Return dtOut

        Catch Ex As Exception
            Throw New NSToolKitException("convertArrayToDataTable Error", Ex)
        End Try

    End Function


    ''' <summary>
    ''' This function converts a two-dimension object array to NCXML.
    ''' </summary>
    ''' <param name="array">The two dimensional object array.</param>
    ''' <remarks>This function generates NCXML from a two dimensional object array.</remarks>
    ''' <returns>String</returns>
    Shared Function convertArrayToNCXML(ByVal array(,) As Object) As String
        If (IsNothing(array)) Then
            Throw New NSToolKitException( _
                "convertArrayToNCXML: Invalid data set.")
        End If

        'Load the NCXML from array...
        Dim sb As New StringBuilder
        Try

            sb.Append("<?xml version='1.0'?><nds><data>")

            ' Rows are read from index 0 through the upper bound of the first dimension.
            For i As Integer = 0 To array.GetUpperBound(0)
                sb.Append("<r>")
                For j As Integer = array.GetLowerBound(1) To array.GetUpperBound(1)
                    sb.Append("<c v=" & Chr(34))
                    ' Convert.ToString gives the value's ToString, and "" for a Nothing cell, so
                    ' that cell gives v="". The value is escaped for the attribute.
                    sb.Append(SharedFunctions.XMLFormat(Convert.ToString(array(i, j))))
                    sb.Append(Chr(34) & " />")
                Next
                sb.Append("</r>")
            Next

            sb.Append("</data></nds>")

        Catch Ex As Exception
            Throw New NSToolKitException("convertArrayToNCXML Error", Ex)
        End Try

        Return sb.ToString

    End Function


    ''' <summary>
    ''' This function converts a two-dimension array into a CSV string.
    ''' </summary>
    ''' <param name="array">The two dimensional object array.</param>
    ''' <returns>String</returns>
    ''' <remarks>If the values in the array contain a space or a comma, the string
    ''' is pre- and postpended with " characters.  When not quoted, spaces are not
    ''' used internally... only to parse values.  When they appear within a value 
    ''' string, they are included, verbatim.  If your values contain quotes, please
    ''' convert them to html equivalents before including the items in the arrayon
    ''' import.</remarks>
    Shared Function convertArrayToCSV(ByVal array(,) As Object) As String
        Return convertArrayToCSV(array, ",")
    End Function


    ''' <summary>
    ''' This function converts a two-dimension array into a CSV string.
    ''' </summary>
    ''' <param name="array">The two dimensional object array.</param>
    ''' <param name="delimiter">The delimiter that separates each item in the row.  Each value should not use
    ''' a delimiter that conflicts with the values beign used.  An empty delimiter string (or one that is 
    ''' not supplied) defaults to a comma.</param>
    ''' <returns>String</returns>
    ''' <remarks>If the values in the array contain a delimeter, the string is pre- and postpended 
    ''' with " characters.  When not quoted, spaces are not used internally... only to parse 
    ''' values.  When they appear within a value string, they are included, verbatim.  If your 
    ''' values contain quotes, please convert them to html equivalents before including the items 
    ''' in the arrayon import.</remarks>
    Shared Function convertArrayToCSV(ByVal array(,) As Object, ByVal delimiter As String) As String
        If (IsNothing(array)) Then
            Throw New NSToolKitException( _
                "convertArrayToNCXML: Invalid data set.")
        End If

        'Load the CSV from array...
        Dim sb As New StringBuilder
        Try
            For i As Integer = 0 To array.GetUpperBound(0)
                ' Line breaks go only between rows, so the text has no trailing newline.
                If (i > 0) Then sb.Append(vbNewLine)
                For j As Integer = array.GetLowerBound(1) To array.GetUpperBound(1)
                    If (j > 0) Then sb.Append(delimiter)
                    ' A value containing the delimiter is wrapped in quotes, so 1,5 becomes "1,5"
                    ' and ParseLine keeps it as one field on the way back. A Nothing cell makes
                    ' ToString throw, which ends the whole call with NSToolKitException.
                    If (array(i, j).ToString.IndexOf(delimiter) > -1) Then sb.Append(Chr(34))
                    sb.Append(array(i, j))
                    If (array(i, j).ToString.IndexOf(delimiter) > -1) Then sb.Append(Chr(34))
                Next
            Next

        Catch Ex As Exception
            Throw New NSToolKitException("convertArrayToCSV Error", Ex)
        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' This function converts a NCXML string to CSV.
    ''' </summary>
    ''' <param name="ncxml">The NCXML data source as input to this function.</param>
    ''' <returns>String</returns>
    ''' <remarks>ncxml should be a valid NCXML data object: <c v="value"/></remarks>
    Shared Function convertNCXMLToCSV(ByVal ncxml As String) As String
        Return convertNCXMLToCSV(ncxml, ",")
    End Function

    ''' <summary>
    ''' This function converts a NCXML string to CSV.
    ''' </summary>
    ''' <param name="ncxml">The NCXML data source as input to this function.</param>
    ''' <returns>String</returns>
    ''' <param name="delimiter">The delimiter that separates each item in the row.  Each value should not use
    ''' a delimiter that conflicts with the values beign used.  An empty delimiter string (or one that is 
    ''' not supplied) defaults to a comma.</param>
    ''' <remarks>ncxml should be a valid NCXML data object: <c v="value"/>
    ''' Values that contain the delimiter are enclosed in quotes.</remarks>
    Shared Function convertNCXMLToCSV(ByVal ncxml As String, ByVal delimiter As String) As String
        Dim retCSV As String = ""
        Dim sbCSV As StringBuilder

        Try
            'Load the NCXML document...
            Dim xmlDoc As New XmlDocument()
            ' With no resolver, DTDs and external entities referenced by the input are not fetched
            ' during LoadXml.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(ncxml)
            Catch ex As XmlException
                ' This is thrown inside the outer Try, so callers receive the generic
                ' "convertNCXMLToCSV Error" with this line/position exception as its
                ' InnerException.
                Throw New NSToolKitException("convertNCXMLToCSV Error (line: " & ex.LineNumber & " pos: " & ex.LinePosition & ")", ex)
            End Try

            'Walk the NCXML and transfer to the CSV text...
            sbCSV = New StringBuilder
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim rowNodes As XmlNodeList
            Dim cellNodes As XmlNodeList
            Dim rowNode As XmlNode
            Dim cellNode As XmlNode
            Dim attColl As XmlNamedNodeMap
            Dim cellValue As String
            Dim nodItem As XmlNode
            Dim row As Integer
            Dim col As Integer
            Dim rowNodeTotal As Integer

            'get the "data" node...
            Dim xmlNodeData As XmlNode = xmlRoot.SelectSingleNode("data")

            'iterate through rows...
            If (xmlNodeData IsNot Nothing) Then

                ' Only r elements directly under the data child of the root element are read. If
                ' there is no data node, the result is an empty string.
                rowNodes = xmlNodeData.SelectNodes("r")
                rowNodeTotal = rowNodes.Count
                row = 1
                For Each rowNode In rowNodes
                    cellNodes = rowNode.SelectNodes("c")
                    col = 1
                    For Each cellNode In cellNodes
                        cellValue = ""
                        attColl = cellNode.Attributes
                        ' A cell without a v attribute is written as an empty field, so the cells
                        ' after it keep their column positions.
                        If (attColl IsNot Nothing) Then
                            nodItem = attColl.GetNamedItem("v")
                            If (nodItem IsNot Nothing) Then
                                cellValue = nodItem.Value
                            End If
                        End If
                        If (col > 1) Then
                            sbCSV.Append(delimiter)
                        End If
                        ' This uses the same quoting rule as convertArrayToCSV, so ParseLine and
                        ' GetDelimitedValue can restore the value.
                        If (cellValue.IndexOf(delimiter) > -1) Then
                            sbCSV.Append(Chr(34))
                        End If
                        sbCSV.Append(cellValue)
                        If (cellValue.IndexOf(delimiter) > -1) Then
                            sbCSV.Append(Chr(34))
                        End If
                        col = col + 1
                    Next
                    ' Rows may have different cell counts, and each is written as it stands. A
                    ' line break follows every row except the last.
                    If (row < rowNodeTotal) Then
                        sbCSV.Append(vbNewLine)
                    End If
                    row = row + 1
                Next

            End If

            'return the value...
            retCSV = sbCSV.ToString

        Catch Ex As Exception
            Throw New NSToolKitException("convertNCXMLToCSV Error", Ex)
        End Try

        Return retCSV

    End Function


    ''' <summary>
    ''' This function converts a NCXML string to a DataTable object.
    ''' </summary>
    ''' <param name="ncxml">The NCXML data source as input to this function.</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>ncxml should be a valid NCXML data object: <c v="value"/></remarks>
    Shared Function convertNCXMLToDataTable( _
        ByVal ncxml As String, _
        ByVal firstRowIsColumnNames As Boolean) As System.Data.DataTable

        Return convertNCXMLToDataTable( _
            ncxml, firstRowIsColumnNames, NSToolKit.TABLE_NAME_DEFAULT)

    End Function


    ''' <summary>
    ''' This function converts a NCXML string to a DataTable object.
    ''' </summary>
    ''' <param name="ncxml">The NCXML data source as input to this function.</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>ncxml should be a valid NCXML data object: <c v="value"/>.  
    ''' All values in the Data Table are treated as string values, not numbers or dates.</remarks>
    Shared Function convertNCXMLToDataTable( _
        ByVal ncxml As String, _
        ByVal firstRowIsColumnNames As Boolean, _
        ByVal tableName As String) As System.Data.DataTable

        Dim dtOut As DataTable

        Try
            'Load the NCXML document...
            Dim xmlDoc As New XmlDocument()
            ' Without a resolver, LoadXml fetches no DTDs or external entities.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(ncxml)
            Catch ex As XmlException
                ' This is rethrown through the outer Catch below, so the line and position end up
                ' in the InnerException of the generic error.
                Throw New NSToolKitException("convertNCXMLToDataTable Error (line: " & ex.LineNumber & " pos: " & ex.LinePosition & ")", ex)
            End Try

            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement

            'make sure we have a proper table name...
            If (tableName.Length = 0) Then
                tableName = NSToolKit.TABLE_NAME_DEFAULT
            End If

            'prepare the dataset... add columns (but not rows)...
            dtOut = New System.Data.DataTable(tableName)

            'Iterate through the columns coming in and add them to the internal table structure...
            Dim rowNodes As XmlNodeList
            Dim cellNodes As XmlNodeList
            Dim dcCol As System.Data.DataColumn
            Dim attColl As XmlNamedNodeMap
            Dim nodItem As XmlNode
            Dim columnName As String
            Dim rowNode As XmlNode
            Dim cellNode As XmlNode
            Dim rowNodeTotal As Integer
            Dim col As Integer

            'get the "data" node...
            Dim xmlNodeData As XmlNode = xmlRoot.SelectSingleNode("data")

            ' Without a data child under the root element, the table comes back with no columns
            ' and no rows.
            If (xmlNodeData IsNot Nothing) Then

                'get the rows within the data node...
                rowNodes = xmlNodeData.SelectNodes("r")
                rowNodeTotal = rowNodes.Count
                Dim row As Integer = 1

                'if we have at least one row, get the first row's columns to establish the columns in the datatable...
                If (rowNodeTotal > 0) Then
                    ' The first r element alone fixes the column set. A later row with more c
                    ' elements fails on drRow(col) and is wrapped as NSToolKitException. A shorter
                    ' row leaves its trailing cells as DBNull.
                    rowNode = rowNodes.Item(0)
                    cellNodes = rowNode.SelectNodes("c")
                    col = 0
                    If (firstRowIsColumnNames) Then
                        For Each cellNode In cellNodes

                            'read the column name...
                            columnName = ""
                            attColl = cellNode.Attributes
                            If (attColl IsNot Nothing) Then
                                nodItem = attColl.GetNamedItem("v")
                                If (nodItem IsNot Nothing) Then
                                    columnName = nodItem.Value
                                End If
                            End If
                            ' A missing or empty name becomes the 1-based position, so a blank
                            ' third header is named "3". Two equal names make Columns.Add throw.
                            If (columnName.Length = 0) Then
                                columnName = CStr(col + 1)
                            End If

                            ' Create a new DataColumn, set its DataType, ColumnName and add it to the table.
                            dcCol = New System.Data.DataColumn
                            dcCol.DataType = System.Type.GetType("System.String")
                            dcCol.ColumnName = columnName
                            dcCol.AutoIncrement = False
                            dcCol.Caption = columnName
                            dcCol.ReadOnly = False
                            dcCol.Unique = False
                            dtOut.Columns.Add(dcCol)
                            col = col + 1
                        Next
                    Else
                        For col = 1 To cellNodes.Count

                            ' Create a new DataColumn, set its DataType, ColumnName and add it to the table.
                            dcCol = New System.Data.DataColumn
                            dcCol.DataType = System.Type.GetType("System.String")
                            ' Generated names are one-based here ("C1", "C2", ...), unlike the
                            ' zero-based "Column 0" names of the array and CSV converters.
                            dcCol.ColumnName = "C" & col
                            dcCol.AutoIncrement = False
                            dcCol.Caption = "C" & col
                            dcCol.ReadOnly = False
                            dcCol.Unique = False
                            dtOut.Columns.Add(dcCol)
                        Next
                    End If
                End If

                'Add the rows to the table...
                Dim drRow As System.Data.DataRow
                For Each rowNode In rowNodes
                    ' The row counter starts at 1, so this skips only the first r element, the one
                    ' already used for the names.
                    If Not ((row = 1) And (firstRowIsColumnNames = True)) Then

                        cellNodes = rowNode.SelectNodes("c")
                        col = 0
                        drRow = dtOut.NewRow()
                        For Each cellNode In cellNodes
                            attColl = cellNode.Attributes
                            If (attColl IsNot Nothing) Then
                                nodItem = attColl.GetNamedItem("v")
                                ' A cell without a v attribute is left as DBNull rather than an
                                ' empty string.
                                If (nodItem IsNot Nothing) Then
                                    drRow(col) = nodItem.Value
                                End If
                            End If
                            col = col + 1
                        Next
                        dtOut.Rows.Add(drRow)
                    End If
                    row = row + 1
                Next

            End If

            'finally, return the table object...
            Return dtOut

        Catch Ex As Exception
            Throw New NSToolKitException("convertNCXMLToDataTable Error", Ex)
        End Try

    End Function

    ''' <summary>
    ''' This function converts a NCXML string to a two-dimensional object array.  
    ''' </summary>
    ''' <param name="ncxml">The NCXML data source as input to this function.</param>
    ''' <returns>Object array</returns>
    ''' <remarks>ncxml should be a valid NCXML data object: <c v="value"/></remarks>
    Shared Function convertNCXMLToArray(ByVal ncxml As String) As Object(,)

        Try
            'Load the NCXML document...
            Dim retArray As Object(,) = Nothing
            Dim xmlDoc As New XmlDocument()
            ' Without a resolver, LoadXml fetches no DTDs or external entities.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(ncxml)
            Catch ex As XmlException
                ' This is wrapped again by the outer Catch, so the line and position end up in the
                ' InnerException.
                Throw New NSToolKitException("convertNCXMLToArray Error (line: " & ex.LineNumber & " pos: " & ex.LinePosition & ")", ex)
            End Try

            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement

            'figure out the dimensions of the array...
            Dim rowNodes As XmlNodeList
            Dim cellNodes As XmlNodeList
            Dim lastRow As Integer
            Dim lastCol As Integer

            'get the "data" node...
            Dim xmlNodeData As XmlNode = xmlRoot.SelectSingleNode("data")

            'iterate through rows...
            If (xmlNodeData IsNot Nothing) Then

                rowNodes = xmlNodeData.SelectNodes("r")
                ' With no r elements, lastRow is -1, and the ReDim below then makes an array with
                ' no rows.
                lastRow = rowNodes.Count - 1
                ' lastCol starts at 0, so the array is at least one column wide even when rows
                ' have no c elements. It grows to fit the widest row.
                lastCol = 0
                Dim rowNode As XmlNode
                For Each rowNode In rowNodes
                    cellNodes = rowNode.SelectNodes("c")
                    lastCol = IIf(cellNodes.Count - 1 > lastCol, cellNodes.Count - 1, lastCol)
                Next

                'create the array...
                Dim cellNode As XmlNode
                Dim attColl As XmlNamedNodeMap
                Dim row As Integer = 0
                Dim col As Integer
                Dim nodItem As XmlNode
                ' Cells past the end of a shorter row, and cells without a v attribute, stay
                ' Nothing.
                ReDim retArray(lastRow, lastCol)
                For Each rowNode In rowNodes
                    cellNodes = rowNode.SelectNodes("c")
                    col = 0
                    For Each cellNode In cellNodes
                        attColl = cellNode.Attributes
                        If (attColl IsNot Nothing) Then
                            nodItem = attColl.GetNamedItem("v")
                            If (nodItem IsNot Nothing) Then
                                retArray(row, col) = nodItem.Value
                            End If
                        End If
                        col = col + 1
                    Next
                    row = row + 1
                Next

                Return retArray
            End If

            ' This is returned when the root has no data child, so callers must handle Nothing as
            ' well as an array with no rows.
            Return Nothing

        Catch Ex As Exception
            Throw New NSToolKitException("convertNCXMLToArray Error", Ex)
        End Try

    End Function


    ''' <summary>
    ''' This function convert a CSV string of values to a two dimensional object array.
    ''' </summary>
    ''' <param name="csv">The CSV string to be converted into an array.</param>
    ''' <returns>Object array</returns>
    ''' <remarks>By default, the delimiter used in the CSV string is a comma.  If the CSV string is
    ''' the result of a concatenated value from a datasource of a NetCharts() object, the CSV may
    ''' use "`" as a delimter instead of a comma.  See the NCX:CSV() function to convert CSV using
    ''' "`" character.  Otherwise, you may use this overloaded version of this function to change the
    ''' delimiter to accommodate your needs.
    ''' 
    ''' Unlike other similar functions, this function parses out any blank ("") rows - those lines
    ''' that do not contain at least one piece of data.  In this way, blank entries in the CSV
    ''' string that would produce empty values are not used in the generated array.</remarks>
    Shared Function convertCSVToArray(ByVal csv As String) As Object(,)
        Return convertCSVToArray(csv, ",")
    End Function


    ''' <summary>
    ''' This function convert a CSV string of values to a two dimensional object array.
    ''' </summary>
    ''' <param name="csv">The CSV string to be converted into an array.</param>
    ''' <returns>Object array</returns>
    ''' <remarks>Unlike other similar functions, this function parses out any blank ("") rows - 
    ''' those lines that do not contain at least one piece of data.  In this way, blank 
    ''' entries in the CSV string that would produce empty values are not used in the 
    ''' generated array.</remarks>
    Shared Function convertCSVToArray(ByVal csv As String, ByVal delimiter As String) As Object(,)

        Try
            ' Splitting on carriage return alone still handles CR+LF text, because the Trim below
            ' removes the line feed left at the start of each following line. Text with bare line
            ' feeds stays a single line.
            Dim rows() As String = csv.Split(Chr(13))
            Dim rowTotal As Integer = 0
            Dim colTotal As Integer = 0
            For i As Integer = rows.GetLowerBound(0) To rows.GetUpperBound(0)
                ' Lines that are empty after trimming are skipped in both passes, so the measured
                ' size and the filled rows agree. Trim removes spaces only at the ends of the
                ' line, not around inner values.
                If (rows(i).Trim.Length > 0) Then
                    rowTotal = rowTotal + 1
                    Dim parts() As String = ParseLine(rows(i).Trim, delimiter)
                    ' colTotal holds the highest part index, not a count. A line of 4 values
                    ' contributes 3, which is the upper bound the declaration below expects.
                    colTotal = IIf(parts.GetUpperBound(0) > colTotal, parts.GetUpperBound(0), colTotal)
                End If
            Next
            ' With only blank input, rowTotal is 0 and the upper bound is -1, which VB accepts as
            ' an array with no rows. Lines shorter than the widest leave their trailing cells as
            ' Nothing.
            Dim retArr(rowTotal - 1, colTotal) As Object
            Dim rowIndex As Integer = 0
            ' Each kept line is parsed a second time. The first pass only measured the dimensions.
            For i As Integer = rows.GetLowerBound(0) To rows.GetUpperBound(0)
                If (rows(i).Trim.Length > 0) Then
                    Dim parts() As String = ParseLine(rows(i).Trim, delimiter)
                    For x As Integer = parts.GetLowerBound(0) To parts.GetUpperBound(0)
                        retArr(rowIndex, x) = GetDelimitedValue(parts(x), delimiter)
                    Next
                    rowIndex = rowIndex + 1
                End If
            Next

            Return retArr
        Catch Ex As Exception
            Throw New Exception("convertCSVToArray: Unable to create NCXML.", Ex)
        End Try

    End Function


    ''' <summary>
    ''' This function convert a CSV string of values to a DataTable object.
    ''' </summary>
    ''' <param name="csv">The CSV string to be converted to a DataTable object.</param>
    ''' <param name="firstRowIsColumnNames">Set to indicate the first row contains column 
    ''' names.  Set to false to indicate that the first row in the array is just data.</param>
    ''' <param name="tableName">The name to be given to the generated data table.  This 
    ''' name is used internally and must be a valid name.  See System.Data.DataTable</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>By default, the delimiter used in the CSV string is a comma.  If the CSV string is
    ''' the result of a concatenated value from a datasource of a NetCharts() object, the CSV may
    ''' use "`" as a delimter instead of a comma.  See the NCX:CSV() function to convert CSV using
    ''' "`" character.  Otherwise, you may use this overloaded version of this function to change the
    ''' delimiter to accommodate your needs.</remarks>
    Shared Function convertCSVToDataTable( _
        ByVal csv As String, _
        ByVal firstRowIsColumnNames As Boolean, _
        ByVal tableName As String) As System.Data.DataTable

        Return convertCSVToDataTable(csv, firstRowIsColumnNames, tableName, ",")
    End Function
    ''' <summary>
    ''' Same as the overload above but with an explicit delimiter. The column set comes from the
    ''' first line alone. Unlike convertCSVToArray, blank lines are not skipped, so a trailing line
    ''' break produces a final row whose first cell is an empty string.
    ''' </summary>
    Shared Function convertCSVToDataTable( _
        ByVal csv As String, _
        ByVal firstRowIsColumnNames As Boolean, _
        ByVal tableName As String, _
        ByVal delimiter As String) As System.Data.DataTable

        'if name not provided, use our default...
        If (tableName.Length = 0) Then
            tableName = NSToolKit.TABLE_NAME_DEFAULT
        End If

        'create and load the datatable...
        Dim dtOut As New System.Data.DataTable(tableName)
        Try
            Dim aLines() As String = csv.Split(Chr(13))
            Dim parts() As String
            ' The first line fixes the column count even when it holds data. A later line with
            ' more values fails on tempDataRow(j) and comes back as NSToolKitException. A shorter
            ' line leaves its trailing cells as DBNull.
            parts = ParseLine(aLines(0).Trim, delimiter)
            Dim firstDataRow As Integer
            If (firstRowIsColumnNames = True) Then
                'add column names to the DataTable...
                For i As Integer = parts.GetLowerBound(0) To parts.GetUpperBound(0)
                    Dim newSingleColumn As New System.Data.DataColumn
                    newSingleColumn.DataType = System.Type.GetType("System.String")
                    ' Names are unquoted the same way as data values. A duplicate name makes
                    ' Columns.Add throw, which is wrapped like any other failure here.
                    newSingleColumn.ColumnName = GetDelimitedValue(parts(i), delimiter)
                    newSingleColumn.AutoIncrement = False
                    newSingleColumn.Caption = GetDelimitedValue(parts(i), delimiter)
                    newSingleColumn.ReadOnly = False
                    newSingleColumn.Unique = False
                    ' Add the column to the table.
                    dtOut.Columns.Add(newSingleColumn)
                Next
            Else
                For i As Integer = parts.GetLowerBound(0) To parts.GetUpperBound(0)
                    Dim newSingleColumn As New System.Data.DataColumn
                    newSingleColumn.DataType = System.Type.GetType("System.String")
                    ' Generated names are zero-based ("Column 0", "Column 1", ...), matching
                    ' convertArrayToDataTable but not the "C1" names from convertNCXMLToDataTable.
                    newSingleColumn.ColumnName = "Column " & i
                    newSingleColumn.AutoIncrement = False
                    newSingleColumn.Caption = "Column " & i
                    newSingleColumn.ReadOnly = False
                    newSingleColumn.Unique = False
                    dtOut.Columns.Add(newSingleColumn)
                Next
            End If

            'insert the data rows...
            firstDataRow = IIf(firstRowIsColumnNames = True, 1, 0)
            ' When firstRowIsColumnNames is True, the first line is never read as data, even if it
            ' was blank.
            For i As Integer = firstDataRow To aLines.GetUpperBound(0)
                Dim tempDataRow As System.Data.DataRow = dtOut.NewRow()
                Dim myParts() As String = ParseLine(aLines(i).Trim, delimiter)
                For j As Integer = myParts.GetLowerBound(0) To myParts.GetUpperBound(0)
                    tempDataRow(j) = GetDelimitedValue(myParts(j), delimiter)
                Next
                dtOut.Rows.Add(tempDataRow)
            Next

            Return dtOut

        Catch Ex As Exception
            Throw New NSToolKitException("convertCSVToDataTable Error", Ex)
        End Try

    End Function


    ''' <summary>
    ''' This function converts a CSV string to NCXML.
    ''' </summary>
    ''' <param name="csv">The CSV string to be converted to NCXML data.</param>
    ''' <returns>String</returns>
    ''' <remarks>Use this function to convert CSV to NCXML.</remarks>
    Shared Function convertCSVToNCXML(ByVal csv As String) As String
        Return convertCSVToNCXML(csv, ",")
    End Function

    ''' <summary>
    ''' This function converts a CSV string to NCXML.
    ''' </summary>
    ''' <param name="csv">The CSV string to converted to NCXML data.  Empty lines are ignored.  If there 
    ''' is a blank value, however, an empty ("") value is used.</param>
    ''' <param name="delimiter">The delimiter that separates each item in the row.  Each value should not use
    ''' a delimiter that conflicts with the values beign used.  An empty delimiter string (or one that is 
    ''' not supplied) defaults to a comma.</param>
    ''' <returns>String</returns>
    ''' <remarks>Unlike other similar functions, this function parses out any blank ("") rows - those 
    ''' lines that do not contain at least one piece of data.  In this way, blank entries in the 
    ''' CSV string that would produce empty values are not used in the generated array.</remarks>
    Shared Function convertCSVToNCXML(ByVal csv As String, ByVal delimiter As String) As String

        Dim sb As New StringBuilder

        Try
            sb.Append("<?xml version='1.0'?><nds><data>")
            Dim aLines() As String = csv.Split(Chr(13))
            For i As Integer = aLines.GetLowerBound(0) To aLines.GetUpperBound(0)
                ' Blank lines are skipped, so a trailing line break adds no empty r element,
                ' unlike convertCSVToDataTable.
                If (aLines(i).Trim.Length > 0) Then
                    sb.Append("<r>")
                    Dim parts() As String = ParseLine(aLines(i).Trim, delimiter)
                    For j As Integer = parts.GetLowerBound(0) To parts.GetUpperBound(0)
                        sb.Append("<c v=" & Chr(34))
                        ' Quotes around a value holding the delimiter are removed before writing,
                        ' so a quoted b,c is stored as b,c.
                        sb.Append(SharedFunctions.XMLFormat(GetDelimitedValue(parts(j), delimiter)))
                        sb.Append(Chr(34) & " />")
                    Next
                    sb.Append("</r>")
                End If
            Next
            sb.Append("</data></nds>")

        Catch Ex As Exception
            Throw New NSToolKitException("convertCSVToNCXML: Unable to create NCXML.", Ex)
        End Try

        Return sb.ToString

    End Function


    ''' <summary>
    ''' This function converts a DataTable object to an array.
    ''' </summary>
    ''' <param name="dt">The DataTable object to be converted into an array.</param>
    ''' <param name="includeColumnNames">Set True to add column names to the first row of the array, 
    ''' or False to elide the column names from the array.</param>
    ''' <returns>Object array</returns>
    Shared Function convertDataTableToArray( _
        ByVal dt As System.Data.DataTable, _
        ByVal includeColumnNames As Boolean) As Object(,)


        If (IsNothing(dt)) Then
            Throw New NSToolKitException( _
                "convertDataTableToArray: Invalid data set.")
        End If

        Try
            ' The header takes row 0 and pushes every data row down by one. With 3 rows, names
            ' give indices 0..3, and no names gives 0..2. An empty table without names gives upper
            ' bound -1, an array with no rows.
            Dim lastRowIndex As Integer = IIf(includeColumnNames, dt.Rows.Count, dt.Rows.Count - 1)
            Dim dataRowOffset As Integer = IIf(includeColumnNames, 1, 0)

            ' A table with no columns gives a second upper bound of -1.
            Dim retArray(lastRowIndex, dt.Columns.Count - 1) As Object

            If (includeColumnNames) Then
                Dim dc As System.Data.DataColumn
                For col As Integer = 0 To dt.Columns.Count - 1
                    dc = dt.Columns(col)
                    retArray(0, col) = dc.ColumnName
                Next
            End If
            Dim dr As DataRow
            For row As Integer = 0 To dt.Rows.Count - 1
                dr = dt.Rows(row)
                For col As Integer = 0 To dt.Columns.Count - 1
                    ' Values are copied as stored, so null cells arrive as DBNull.Value, not
                    ' Nothing.
                    retArray(row + dataRowOffset, col) = dr(col)
                Next
            Next

            Return retArray

        Catch Ex As Exception
            Throw New NSToolKitException("convertDataTableToArray: Unable to create DataTable.", Ex)
        End Try

    End Function

    ''' <summary>
    ''' This function converts a DataTable object to a CSV string.
    ''' </summary>
    ''' <param name="dt">The DataTable object to be converted into a CSV.</param>
    ''' <param name="includeColumnNames">Set True to add column names to the first row of the CSV, 
    ''' or False to elide the column names from the CSV.</param>
    ''' <returns>String</returns>
    ''' <remarks>Each DataRow is converted to a line of CSV with each item delimited with a comma.
    ''' Values that contain a comma are enclosed in quotes.</remarks>
    Shared Function convertDataTableToCSV( _
        ByVal dt As System.Data.DataTable, _
        ByVal includeColumnNames As Boolean) As String
        Return convertDataTableToCSV(dt, includeColumnNames, ",")
    End Function


    ''' <summary>
    ''' This function converts a DataTable object to a CSV string.
    ''' </summary>
    ''' <param name="dt">The DataTable object to be converted into a CSV.</param>
    ''' <param name="includeColumnNames">Set True to add column names to the first row of the CSV, 
    ''' or False to elide the column names from the CSV.</param>
    ''' <param name="delimiter">The delimiter that separates each item in the row.  Each value should not use
    ''' a delimiter that conflicts with the values beign used.  An empty delimiter string (or one that is 
    ''' not supplied) defaults to a comma.</param>
    ''' <returns>String</returns>
    ''' <remarks>Each DataRow is converted to a line of CSV with each item separated by the delimiter.
    ''' Values that contain the delimiter are enclosed in quotes.</remarks>
    Shared Function convertDataTableToCSV( _
        ByVal dt As System.Data.DataTable, _
        ByVal includeColumnNames As Boolean, _
        ByVal delimiter As String) As String

        If (IsNothing(dt)) Then
            Throw New NSToolKitException( _
                "convertArrayToNCXML: Invalid data set.")
        End If

        'Load the CSV from datatable...
        Dim sb As New StringBuilder
        Try

            If (includeColumnNames) Then
                For i As Integer = 0 To dt.Columns.Count - 1
                    If (i > 0) Then sb.Append(delimiter)
                    sb.Append(dt.Columns(i).ColumnName)
                Next
            End If
            For i As Integer = 0 To dt.Rows.Count - 1
                ' The line break goes before each data row, and after the header when there is
                ' one, so the text never ends with a line break.
                If (i > 0 Or includeColumnNames) Then sb.Append(vbNewLine)
                Dim dr As DataRow = dt.Rows(i)
                For j As Integer = 0 To dt.Columns.Count - 1
                    If (j > 0) Then sb.Append(delimiter)
                    ' DBNull converts to an empty string, so null cells become empty fields.
                    ' Values holding the delimiter are quoted as in convertArrayToCSV.
                    If (dr(j).ToString.IndexOf(delimiter) > -1) Then sb.Append(Chr(34))
                    sb.Append(dr(j))
                    If (dr(j).ToString.IndexOf(delimiter) > -1) Then sb.Append(Chr(34))
                Next
            Next

        Catch Ex As Exception
            Throw New NSToolKitException("convertDataTableToCSV: Unable to create NCXML.", Ex)
        End Try

        Return sb.ToString

    End Function


    ''' <summary>
    ''' This function converts a DataTable object to NCXML.
    ''' </summary>
    ''' <param name="dt">The DataTable object to be converted into a NCXML data stream.</param>
    ''' <param name="includeColumnNames">Set True to add column names to the first row of the NCXML, 
    ''' or False to elide the column names from the NCXML.</param>
    ''' <returns>String</returns>
    ''' <remarks>Each value in the DataColumn is added to a data object row as a
    ''' data object column.</remarks>
    Shared Function convertDataTableToNCXML( _
        ByVal dt As System.Data.DataTable, _
        ByVal includeColumnNames As Boolean) As String

        If (IsNothing(dt)) Then
            Throw New NSToolKitException( _
                "convertArrayToNCXML: Invalid data set.")
        End If

        'load the NCXML from datatable...
        Dim sb As New StringBuilder
        Try
            sb.Append("<?xml version='1.0'?><nds><data>")

            'add the column names in the first row as NCXML data if requested...
            If (includeColumnNames) Then
                sb.Append("<r>")
                Dim dcOne As System.Data.DataColumn
                For i As Integer = 0 To dt.Columns.Count - 1
                    dcOne = dt.Columns(i)
                    sb.Append("<c v=" & Chr(34))
                    sb.Append(SharedFunctions.XMLFormat(dcOne.ColumnName))
                    sb.Append(Chr(34) & " />")
                Next
                sb.Append("</r>")
            End If

            'iterate through the DataTable, adding values as NCXML data objects...
            Dim dr As DataRow
            For row As Integer = 0 To dt.Rows.Count - 1
                sb.Append("<r>")
                dr = dt.Rows(row)
                For col As Integer = 0 To dt.Columns.Count - 1
                    sb.Append("<c v=" & Chr(34))
                    ' Convert.ToString gives the value's ToString. A DBNull cell gives an empty
                    ' string, so the attribute becomes v="". The value is escaped for the attribute.
                    sb.Append(SharedFunctions.XMLFormat(Convert.ToString(dr(col))))
                    sb.Append(Chr(34) & " />")
                Next
                sb.Append("</r>")
            Next

            sb.Append("</data></nds>")
        Catch Ex As Exception
            Throw New NSToolKitException("putDataCacheEntry: Unable to create NCXML.", Ex)
        End Try

        Return sb.ToString

    End Function


    'parses a delimited line into an array of values...
    Private Shared Function ParseLine( _
        ByVal oneLine As String, _
        ByVal delimiter As String) As String()

        'if delimiter is empty, default to a comma...
        If (delimiter.Length = 0) Then delimiter = ","

        ' The lookahead lets the delimiter match only when an even number of quote characters
        ' follows it to the end of the line, that is, when it sits outside a quoted value. For
        ' a,"b,c",d split on a comma this gives a | "b,c" | d. The quotes stay on the middle part,
        ' and GetDelimitedValue strips them afterwards. An empty line splits into one empty
        ' string. The delimiter is escaped, so a pipe or a dot matches only itself.
        Dim pattern As String = _
            Regex.Escape(delimiter) & "(?=(?:[^" & Chr(34) & "]*" & Chr(34) & "[^" & Chr(34) & "]*" & Chr(34) & ")*(?![^" & _
            Chr(34) & "]*" & Chr(34) & "))"


        ' Split the string at the delimiter if the delimiter is not surrounded by quotes. 
        Dim reg As New Regex(pattern)

        'return the full line, broken to an array...
        Return reg.Split(oneLine)

    End Function

    ''' <summary>
    ''' Returns the value from a delimited line.
    ''' </summary>
    ''' <param name="original">Original value.</param>
    ''' <param name="delimiter">The delimiter the strings are split apart with.</param>
    ''' <remarks>If the value contains the delimiter within its enclosing characters,
    ''' the enclosing first and last characters are removed.</remarks>
    Private Shared Function GetDelimitedValue(ByVal original As String, ByVal delimiter As String) As String

        ' The first and last characters are removed only when the text between them holds the
        ' delimiter. A quoted b,c becomes b,c, while a quoted value without the delimiter keeps
        ' its quotes. The outer characters are not compared to a quote before being dropped.
        If (ContainsDelimiter(original, delimiter)) Then
            Return original.Substring(1, original.Length - 2)
        Else
            Return original
        End If

    End Function


    ''' <summary>
    ''' Returns true if the value passed, without its first and last characters,
    ''' contains the delimiter (i.e the string is encapsulated and holds a
    ''' delimiter character within it).
    ''' </summary>
    ''' <param name="original">Value to check.</param>
    ''' <param name="delimiter">The delimiter used to separate the string parts.</param>
    Private Shared Function ContainsDelimiter(ByVal original As String, ByVal delimiter As String) As Boolean
        'dlimited values have at least three characters...
        If (original.Length < 3) Then Return False

        ' This uses the same comma default as ParseLine, so the check matches the delimiter the
        ' line was split on. A value needs at least three characters to qualify: two enclosing
        ' ones plus one delimiter. For example, a quoted lone comma yields ",".
        If (delimiter.Length = 0) Then delimiter = ","

        'get the value trimmed of it's delimiters...
        Dim trimmed As String = original.Substring(1, original.Length - 2)

        'return true if inner value contains the delimiter..
        Return (trimmed.IndexOf(delimiter) > -1)

    End Function


End Class
