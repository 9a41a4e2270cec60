' Stand-in for the SAF host: its connection (ISAFConnect) and application object over a SQLite
' SAF database. A column ID<T>, where T is a table, links to T.
Imports System.Globalization

Public Class SAFConnect
    Implements ISAFConnect, ISAFApplication

    Private ReadOnly _db As SqliteConnection

    ''' <summary>Opens the database, creating it from saf.sql when the file does not exist yet.</summary>
    Public Sub New(databaseFile As String)
        Dim isNew = Not File.Exists(databaseFile)
        _db = New SqliteConnection("Data Source=" & databaseFile)
        _db.Open()
        _db.CreateFunction("Year", Function(d As String) If(d Is Nothing, Nothing, CObj(DateTime.Parse(d, CultureInfo.InvariantCulture).Year)))
        ' Convert ignores its type and style arguments and reads the text only as d.M.yyyy, giving
        ' NULL for blank text, unlike SQL Server's CONVERT, where the style number picks the date
        ' format; SqlDialect rewrites Convert(datetime, ...) calls into this one.
        _db.CreateFunction("Convert", Function(type As Object, text As String, style As Integer) If(String.IsNullOrWhiteSpace(text), Nothing, DateTime.ParseExact(text.Trim(), "d.M.yyyy", CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss")))
        _db.CreateFunction("left", Function(s As String, n As Integer) If(s Is Nothing, Nothing, Strings.Left(s, n)))
        _db.CreateFunction("getUserID", Function() UserID)
        _db.CreateFunction("getUserOption", Function(user As Integer, objectName As String, optionName As String, defaultValue As Object) UserOption(user, objectName, optionName, defaultValue))
        If isNew Then ExecuteSQL(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "saf.sql")))
    End Sub

    Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property UserID As Integer = 1 Implements ISAFConnect.UserID

    Public ReadOnly Property Attributes(attribute As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
        Get
            Return SAFLanguageEnum.SAF_ENG
        End Get
    End Property

    Public Sub ExecuteSQL(sql As String, Optional mode As SQLExecuteEnum = SQLExecuteEnum.SQLExecute_Default) Implements ISAFConnect.ExecuteSQL
        Using command As New SqliteCommand(ToSQLite(sql), _db)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public ReadOnly Property TableInfos As ISAFParams Implements ISAFApplication.TableInfos
        Get
            Dim infos As New SAFParams("TableInfos")
            For Each table In Tables()
                Dim columnNames = Columns(table).Select(Function(c) c.Name).ToList()
                Dim info = infos.Add(table)
                ParamsValue(info, "IsRegister") = columnNames.Contains("Code", StringComparer.OrdinalIgnoreCase) AndAlso columnNames.Contains("DXCode", StringComparer.OrdinalIgnoreCase)
                ParamsValue(info, "SystemTable") = False
            Next
            Return infos
        End Get
    End Property

    Public Function NewISAFParams() As ISAFParams Implements ISAFApplication.NewISAFParams
        Return New SAFParams("")
    End Function

    ''' <summary>The stand-in holds one language, so names come back as they are.</summary>
    Public Function Translate(name As String, fromLanguage As SAFLanguageEnum, toLanguage As SAFLanguageEnum) As String Implements ISAFApplication.Translate
        Return name
    End Function

    Public Function NewObject(name As String) As ISAFObject Implements ISAFApplication.NewObject
        Dim result As New SAFObject
        Dim fields = DirectCast(result.Fields, SAFFields)
        Dim tableNames = Tables()
        For Each column In Columns(name)
            Dim linked = If(column.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase), tableNames.Find(Function(t) String.Equals("ID" & t, column.Name, StringComparison.OrdinalIgnoreCase)), Nothing)
            Dim fld As New SAFField With {.Name = column.Name}
            If linked IsNot Nothing Then
                fld.Attrs.Add(ISAFFieldAttributeEnum.SAFObjectField_IsForeignKey)
                fields.Add(LinkField(linked, "ID", column.Name, 16384))
            ElseIf Not column.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                fld.Attrs.Add(ISAFFieldAttributeEnum.SAFObjectField_Auto)
                Dim type = column.Type.ToUpperInvariant()
                If type = "BIT" Then
                    fld.FType = SAFDataType.SAFDataType_Bit
                ElseIf type.StartsWith("DATE") Then
                    fld.Attrs.Add(ISAFFieldAttributeEnum.SAFObjectField_Date)
                ElseIf {"INT", "FLOA", "REAL", "DOUB", "DECI", "NUME"}.Any(Function(t) type.Contains(t)) Then
                    fld.Attrs.Add(ISAFFieldAttributeEnum.SAFObjectField_Numeric)
                Else
                    fld.Attrs.Add(ISAFFieldAttributeEnum.SAFObjectField_AutoStr)
                End If
                fld.DefaultValue = If(column.DefaultValue?.Trim("'"c), If(fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr), "", "0"))
            End If
            fields.Add(fld)
        Next
        For Each other In tableNames
            If Columns(other).Any(Function(c) String.Equals(c.Name, "ID" & name, StringComparison.OrdinalIgnoreCase)) Then
                fields.Add(LinkField(other, "ID" & name, "ID", EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable))
            End If
        Next
        Return result
    End Function

    Public Function InitObject(sql As String, arg2 As String, arg3 As String, arg4 As String, recordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
        Dim result As New SAFObject
        Using command As New SqliteCommand(ToSQLite(sql), _db), reader = command.ExecuteReader()
            While reader.Read()
                result.Rows.Add(Enumerable.Range(0, reader.FieldCount).ToDictionary(Function(i) reader.GetName(i), Function(i) reader.GetValue(i), StringComparer.OrdinalIgnoreCase))
            End While
        End Using
        Return result
    End Function

    Private Shared Function LinkField(linkObject As String, propertyName As String, propertyValue As String, linkAttributes As Integer) As SAFField
        Return New SAFField With {.Name = linkObject, .FType = SAFDataType.SAFDataType_Table, .LinkObject = linkObject,
            .LinkProperty = New SAFParams(propertyName) With {.Value = propertyValue}, .LinkAttributes = linkAttributes}
    End Function

    Private Function Tables() As List(Of String)
        Return Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name").Select(Function(r) CStr(r(0))).ToList()
    End Function

    Private Function Columns(table As String) As IEnumerable(Of (Name As String, Type As String, DefaultValue As String))
        Return Query("SELECT name, type, dflt_value FROM pragma_table_info(@table)", New SqliteParameter("@table", table)).
            Select(Function(r) (CStr(r(0)), CStr(r(1)), TryCast(r(2), String)))
    End Function

    ''' <summary>getUserOption(user, object, option, default): a value of the UserOptions table, else the default.</summary>
    Private Function UserOption(user As Integer, objectName As String, optionName As String, defaultValue As Object) As Object
        Dim rows = Query("SELECT Value FROM UserOptions WHERE UserID = @user AND ObjectName = @object AND OptionName = @option",
            New SqliteParameter("@user", user), New SqliteParameter("@object", objectName), New SqliteParameter("@option", optionName))
        Return If(rows.Count > 0, rows(0)(0), defaultValue)
    End Function

    Private Function Query(sql As String, ParamArray parameters As SqliteParameter()) As List(Of Object())
        Dim rows As New List(Of Object())
        Using command As New SqliteCommand(sql, _db)
            command.Parameters.AddRange(parameters.AsEnumerable())
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

End Class

''' <summary>A SAF object: its fields, and the rows of a record set.</summary>
Public Class SAFObject
    Implements ISAFObject

    Public ReadOnly Property Rows As New List(Of Dictionary(Of String, Object))
    Private _position As Integer

    Public ReadOnly Property Fields As ISAFFields = New SAFFields Implements ISAFObject.Fields

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return _position >= Rows.Count
        End Get
    End Property

    Public Function Field(name As String) As Object Implements ISAFObject.Field
        Return Rows(_position)(name)
    End Function

    Public Sub NextRec() Implements ISAFObject.NextRec
        _position += 1
    End Sub

End Class

''' <summary>The fields of a SAF object, found by name whatever its case.</summary>
Public Class SAFFields
    Inherits List(Of ISAFField)
    Implements ISAFFields

    Public Overloads Function Exists(name As String) As Boolean Implements ISAFFields.Exists
        Return Item(name) IsNot Nothing
    End Function

    Public Shadows Function Item(name As String) As ISAFField Implements ISAFFields.Item
        Return Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

End Class

Public Class SAFField
    Implements ISAFField

    Public Property Name As String Implements ISAFField.Name
    Public ReadOnly Property Attrs As New HashSet(Of ISAFFieldAttributeEnum)
    Public Property FType As SAFDataType Implements ISAFField.FType
    Public Property LinkAttributes As Integer Implements ISAFField.LinkAttributes
    Public Property LinkProperty As ISAFParams Implements ISAFField.LinkProperty
    Public Property LinkObject As String Implements ISAFField.LinkObject
    Public Property DefaultValue As Object Implements ISAFField.DefaultValue

    Public ReadOnly Property Attributes(attribute As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
        Get
            Return Attrs.Contains(attribute)
        End Get
    End Property

End Class
