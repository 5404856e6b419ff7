' STAND-IN for the Visual FoxPro OLE DB provider (vfpoledb), a Windows COM component that cannot be
' had here. QuaroNia.vbproj compiles this file into QuaroNia.exe only when it is not built on
' Windows; Visual Basic then takes these types before the same names in System.Data, so
' DBFReader2Table reads the meet's DBF tables through them unchanged. It opens the .dbf file named
' by Data Source and runs "select * from T", with "order by a, b" where given; any other SQL is
' refused. Values come back with the provider's types: C as String padded to the field width (code
' page 1252), N and F as Decimal, L as Boolean, D as DateTime, blank values as DBNull. Rows marked
' deleted are skipped.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly FileName As String

        Public Sub New(connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            FileName = CStr(builder("Data Source"))
        End Sub

        ''' <summary>
        ''' Only checks that the file exists; the real OleDbConnection.Open connects through the
        ''' provider and reads nothing from disk at this point.
        ''' </summary>
        Public Sub Open()
            If Not Global.System.IO.File.Exists(FileName) Then Throw New Global.System.IO.FileNotFoundException("File not found.", FileName)
        End Sub

        ''' <summary>
        ''' Does nothing, as this stub holds no open handle; the real Close ends the provider
        ''' connection.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly CommandText As String
        Private ReadOnly Connection As OleDbConnection

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            ' Sorting is done afterwards through DataView.Sort with the captured column list, not
            ' by a database engine as with the real provider.
            Dim query As Global.System.Text.RegularExpressions.Match = Global.System.Text.RegularExpressions.Regex.Match(CommandText, "^select \* from \w+(?: order by (\w+(?:, *\w+)*))?$", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New NotSupportedException("The provider stand-in does not run this SQL: " & CommandText)
            Dim table As DataTable = ReadTable(Connection.FileName)
            If query.Groups(1).Success Then
                table.DefaultView.Sort = query.Groups(1).Value
                table = table.DefaultView.ToTable()
            End If
            Return New OleDbDataReader(table.CreateDataReader())
        End Function

        Private Shared Function ReadTable(fileName As String) As DataTable
            Dim bytes As Byte() = Global.System.IO.File.ReadAllBytes(fileName)
            Dim encoding As Global.System.Text.Encoding = Global.System.Text.Encoding.GetEncoding(1252)
            Dim recordCount As Integer = BitConverter.ToInt32(bytes, 4)
            Dim headerLength As Integer = BitConverter.ToUInt16(bytes, 8)
            Dim recordLength As Integer = BitConverter.ToUInt16(bytes, 10)
            Dim table As New DataTable With {.Locale = Global.System.Globalization.CultureInfo.InvariantCulture}
            Dim types As New List(Of Char)
            Dim offsets As New List(Of Integer)
            Dim lengths As New List(Of Integer)
            Dim offset As Integer = 1
            ' Field descriptors are 32 bytes each, from byte 32 up to the 0x0D terminator.
            For descriptor As Integer = 32 To headerLength - 1 Step 32
                If bytes(descriptor) = &HD Then Exit For
                Dim name As String = encoding.GetString(bytes, descriptor, 11).Split(ChrW(0))(0).ToLower
                Dim fieldType As Char = ChrW(bytes(descriptor + 11))
                Select Case fieldType
                    Case "C"c
                        table.Columns.Add(name, GetType(String))
                    Case "N"c, "F"c
                        table.Columns.Add(name, GetType(Decimal))
                    Case "L"c
                        table.Columns.Add(name, GetType(Boolean))
                    Case "D"c
                        table.Columns.Add(name, GetType(DateTime))
                    ' Fields of any type other than C, N, F, L or D stop the read here, while the
                    ' real provider also returns types such as memo or integer.
                    Case Else
                        Throw New NotSupportedException("The provider stand-in does not read fields of type " & fieldType & ": " & fileName)
                End Select
                types.Add(fieldType)
                offsets.Add(offset)
                lengths.Add(bytes(descriptor + 16))
                offset += bytes(descriptor + 16)
            Next

            For record As Integer = 0 To recordCount - 1
                Dim start As Integer = headerLength + record * recordLength
                If bytes(start) = AscW("*"c) Then Continue For
                Dim row As DataRow = table.NewRow()
                For field As Integer = 0 To types.Count - 1
                    Dim text As String = encoding.GetString(bytes, start + offsets(field), lengths(field))
                    If types(field) = "C"c Then
                        row(field) = text
                    ElseIf text.Trim.Length = 0 OrElse text.Trim = "?" Then
                        row(field) = DBNull.Value
                    ElseIf types(field) = "L"c Then
                        row(field) = "TtYy".Contains(text.Trim)
                    ElseIf types(field) = "D"c Then
                        row(field) = DateTime.ParseExact(text, "yyyyMMdd", Global.System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        row(field) = Decimal.Parse(text.Trim, Global.System.Globalization.NumberStyles.Float, Global.System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function
    End Class

    ''' <summary>
    ''' Hands the rows that ExecuteReader read on to DataTable.Load.
    ''' </summary>
    Public Class OleDbDataReader
        Inherits Common.DbDataReader
        Private ReadOnly Rows As DataTableReader

        Friend Sub New(rows As DataTableReader)
            Me.Rows = rows
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return Rows.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Rows.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Rows.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Rows.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return Rows.RecordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Rows(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return Rows(name)
            End Get
        End Property

        Public Overrides Sub Close()
            Rows.Close()
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Return Rows.GetSchemaTable()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return Rows.NextResult()
        End Function

        Public Overrides Function Read() As Boolean
            Return Rows.Read()
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Rows.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Rows.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return Rows.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Rows.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return Rows.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Rows.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
            Return Rows.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Rows.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Rows.GetDouble(ordinal)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return Rows.GetEnumerator()
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return Rows.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Rows.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return Rows.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Rows.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Rows.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Rows.GetInt64(ordinal)
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return Rows.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return Rows.GetOrdinal(name)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return Rows.GetString(ordinal)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return Rows.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Return Rows.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return Rows.IsDBNull(ordinal)
        End Function
    End Class

End Namespace
