Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports System.IO
Imports Mellaria.SAF.ServFunctions
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' All the import work happens inside ImportData. It first copies the file into a per-user staging
''' table, plus one staging table for each detail table named in the header. It then moves the
''' staged rows into the target table and its detail and link tables with set-based SQL. Option
''' Compare Text at the top makes every string = and &lt;&gt; in this file case-insensitive, so
''' "code", "CODE" and "Code" all pass the header test and the table-name checks.
''' </summary>
Public Class CSVImport
    Implements ISAFImportExportNET


    ''' <summary>
    ''' Set by the host through the Callback property. When it is Nothing, no dialog, progress or
    ''' message is shown, and overwrite falls back to No.
    ''' </summary>
    Private _callback As ISAFCallback
    ''' <summary>
    ''' Starts as a params object from the helper. ImportData reads its optional SAFType entry to
    ''' fix the target table without asking the user.
    ''' </summary>
    Private _properties As ISAFParams = VB6Helper.VB6Helper.CreateParams()
    ''' <summary>
    ''' Stored by ImportData on each call. Properties only uses it to build a params object when
    ''' _properties has been set to Nothing.
    ''' </summary>
    Private _safConnect As ISAFConnect


    ''' <summary>
    ''' Write-only: the host hands the callback in, and only this class's own methods read it.
    ''' </summary>
    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            Me._callback = value
        End Set
    End Property

    Private ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The mask comes from the localized string table, so the file filter follows the
            ' current language.
            Return SStr(SAFStrings.ImportCSVFileMask)
        End Get
    End Property

    Private Property Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ' Replaces a Nothing value with a fresh params object only once a connection is
            ' stored. If the host sets Nothing before ImportData has run, the getter returns
            ' Nothing.
            If Me._properties Is Nothing AndAlso Not Me._safConnect Is Nothing Then
                Me._properties = Me._safConnect.Parent.newISAFParams()
            End If
            Return Me._properties
        End Get
        Set(value As ISAFParams)
            Me._properties = value
        End Set
    End Property

    Public Function ExportData(ByVal safObject As ISAFObject, ByVal selection As Object, ByVal fileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    Public Function SetOptions(ByVal safObject As ISAFObject, ByVal selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Return True
    End Function


    Public Property IsNETPlugin As Boolean
    Public Property Mode As String

    ''' <summary>
    ''' Returns True on success or when the user cancels the options dialog. It returns Nothing when
    ''' the form-load notify refuses, when a Code field is missing, or when any exception is caught,
    ''' including the -7777 cancel raised by Notify.
    ''' </summary>
    Private Function ImportData(ByVal safConnect As ISAFConnect, ByVal fileName As String) As Object Implements ISAFImportExportNET.ImportData

        Dim codeColumn As Integer
        Dim multiTables As Boolean
        Dim passNo As Integer
        Dim unicodePrefix As String
        Dim dateUpdateList As String
        Dim delimit As String
        Dim errText As String = ""
        Dim fld As ISAFField
        Dim fields As Dictionary(Of String, String)
        Dim attrList As List(Of String)
        Dim j As Integer
        Dim lineNo As Integer
        Dim detailSql As String = ""
        Dim headerTable As String
        Dim tablesIDs As Dictionary(Of Integer, String)
        Dim detailUpdateList As String
        Dim overwriteExist As Boolean
        Dim missingCodes As ISAFObject
        Dim attrListS As List(Of String)
        Dim detailTmpTables As Dictionary(Of String, String)
        Dim col As Integer
        Dim sourceColumn As String
        Dim sourceAlias As String
        Dim registers As List(Of String)
        Dim linkTables As Dictionary(Of String, String)
        Dim tabOrig As String
        Dim insertSql As String
        Dim masterTmpTable As String = ""
        Dim englishTableName As String
        Dim sql As String
        Dim firstLine As String
        Dim secondLine As String
        Dim reader As StreamReader
        Dim safTable As String = ""
        Dim safObject As ISAFObject
        Dim tableInfos As ISAFParams
        Dim paramsValues As ISAFParams
        Dim detailTmpTable As String = ""
        Dim tmpTable As String
        Dim linkUpdateList As String
        Dim linkTable As String = ""
        Dim updateAlias As String
        Dim detailObject As ISAFObject
        Dim detailColumns As String
        Dim detailValues As String
        Dim linkUpdates As String
        Dim detailUpdates As String
        Dim cellValue As String
        Dim linkColumn As String
        Dim currentDetailTmpTable As String
        Dim detailField As String
        Dim detailValue As String
        Dim detailNo As Integer
        Dim maxDetailNo As Integer
        Dim allFields As String()
        Dim masterIdColumn As String
        Dim sqlUpdate As String
        Dim detailIndex As Integer

        Dim paramMasterTable As String = ""

        Try
            ' Maps a column index j to the table its header names, and index j*1000 to the outer
            ' link table of a three-part header. Example: column 3 with header #Link.Table.Field
            ' gives tablesIDs(3)="Table" and tablesIDs(3000)="Link".
            tablesIDs = New Dictionary(Of Integer, String)

            ' Keys are bracketed staging names such as [Table_Tmp], compared without regard to
            ' case.
            detailTmpTables = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' Maps an outer link table name to the detail table it joins, filled from three-part
            ' headers.
            linkTables = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            Me._safConnect = safConnect
            tableInfos = Me._safConnect.Parent.TableInfos

            ' A SAFType entry preselects the target only when it names a known table that is a
            ' register or is WRPersonAccount. Otherwise safTable stays empty and the user picks
            ' from a list.
            If _properties.Exists("SAFType") Then
                paramMasterTable = ParamsValue(_properties, "SAFType")
            End If

            If tableInfos.Exists(paramMasterTable) Then

                ' The IsRegister value is used directly as a Boolean. WRPersonAccount is accepted
                ' by name even without that flag.
                If ParamsValue(ParamsObject(tableInfos, paramMasterTable), "IsRegister") OrElse paramMasterTable = "WRPersonAccount" Then
                    safTable = paramMasterTable
                End If

            End If

            registers = New List(Of String)
            If Len(safTable) = 0 Then
                ' Builds the choice list from non-system tables flagged IsRegister. Each entry is
                ' the English name followed by the real table name in parentheses, which is cut
                ' back out after the user chooses.
                For Each ti As ISAFParams In tableInfos
                    If Not CBool(ParamsValue(ti, "SystemTable")) Then
                        If ParamsValue(ti, "IsRegister") Then
                            registers.Add(Me._safConnect.Parent.Translate(ti.Name, SAFLanguageEnum.SAFLanguage_Current, SAFLanguageEnum.SAFLanguage_EN) & " (" & ti.Name & ")")
                        End If
                    End If
                Next
                ' Sorting orders entries by their English names, and the first one becomes the
                ' dialog default.
                registers.Sort()
            End If

            ' The third argument lets a byte-order mark override the Windows-1252 default, so
            ' BOM-marked UTF-8 or UTF-16 files are read correctly.
            reader = New StreamReader(fileName, System.Text.Encoding.GetEncoding("Windows-1252"), True)

            firstLine = reader.ReadLine()

            secondLine = reader.ReadLine()

            ' A delimiter candidate is accepted when splitting the header and the first data line
            ' by it gives equal field counts greater than one. Example: "Code;Name" and
            ' "A1;Widget" both give 2 with ";", so ";" wins. Candidates are tried in the order
            ' ";", ",", tab.
            delimit = ";"

            attrList = Split(firstLine, delimit).ToList

            attrListS = Split(secondLine, delimit).ToList


            If attrList.Count = attrListS.Count AndAlso attrList.Count > 1 Then


            Else

                delimit = ","

                attrList = Split(firstLine, delimit).ToList

                attrListS = Split(secondLine, delimit).ToList


                If attrList.Count = attrListS.Count AndAlso attrList.Count > 1 Then


                Else

                    delimit = vbTab

                    attrList = Split(firstLine, delimit).ToList

                    attrListS = Split(secondLine, delimit).ToList


                    If attrList.Count = attrListS.Count AndAlso attrList.Count > 1 Then


                    Else

                        ' No candidate fitted, so the empty string flags that the user must choose
                        ' the delimiter in the dialog.
                        delimit = ""
                    End If
                End If

            End If

            ' This reader only supplies the two sample lines; the file is reopened once the
            ' delimiter is settled.
            reader.Close()


            paramsValues = Me._safConnect.Parent.NewISAFParams

            If Len(safTable) = 0 Then
                ' The Register entry holds the choice array. DefaultValue is the first sorted
                ' entry, and SelectOnly limits input to the list.
                ParamsValue(paramsValues, SStr(SAFStrings.Register)) = registers.ToArray
                ParamsValue(paramsValues, SStr(SAFStrings.Register), "DefaultValue") = registers(0)
                ParamsValue(paramsValues, SStr(SAFStrings.Register), "SelectOnly") = True
            End If
            If Len(delimit) = 0 Then
                ParamsValue(paramsValues, SStr(SAFStrings.Delimiter)) = {",", ";", "Tab"}
                ParamsValue(paramsValues, SStr(SAFStrings.Delimiter), "DefaultValue") = ";"

            End If


            ' With the default No, existing non-empty values are kept and only empty ones are
            ' filled, as the CASE expressions built below show.
            ParamsValue(paramsValues, SStr(SAFStrings.OverwriteExisting)) = {SStr(SAFStrings.Yes), SStr(SAFStrings.No)}
            ParamsValue(paramsValues, SStr(SAFStrings.OverwriteExisting), "DefaultValue") = SStr(SAFStrings.No)
            ParamsValue(paramsValues, SStr(SAFStrings.OverwriteExisting), "SelectOnly") = True


            ParamsValue(paramsValues, "NoIco") = True

            ' Without a callback there is no dialog, so overwrite is forced to No. With one, a
            ' cancelled dialog ends the import and still returns True.
            If _callback Is Nothing Then
                ParamsValue(paramsValues, SStr(SAFStrings.OverwriteExisting)) = SStr(SAFStrings.No)
            Else
                If Not Me._callback.InputBox(1001, paramsValues, SAFMsgBoxStyle.SAFMsgBoxOkCancel) Then
                    ImportData = True
                    Exit Function
                End If
            End If

            ' The stored answer is compared with the localized Yes string, so the test follows the
            ' current language.
            overwriteExist = CStr(ParamsValue(paramsValues, SStr(SAFStrings.OverwriteExisting))) = SStr(SAFStrings.Yes)

            If Not _callback Is Nothing Then
                ' A False reply to the form-load notify ends the import before any table is
                ' touched, returning Nothing.
                If _callback.Notify(1001, enuSAFNotifies.SAFNotify_FormLoad, "", 6) = False Then
                    Exit Function
                End If
            End If

            If Len(safTable) = 0 Then
                safTable = ParamsValue(paramsValues, SStr(SAFStrings.Register))

                ' Extracts the table from an entry like "English name (TableName)". Mid keeps what
                ' follows the last "(", and Left drops the closing ")".
                safTable = Mid(safTable, InStrRev(safTable, "(") + 1)
                safTable = Left(safTable, Len(safTable) - 1)
            End If
            If Len(delimit) = 0 Then

                ' The dialog offers the word "Tab", which is mapped to the real tab character; ","
                ' and ";" are used as chosen.
                delimit = If(CStr(ParamsValue(paramsValues, SStr(SAFStrings.Delimiter))) <> "Tab", CStr(ParamsValue(paramsValues, SStr(SAFStrings.Delimiter))), vbTab)

            End If


            ' tabOrig keeps the master table name, because safTable is later overwritten with each
            ' detail table while the detail phase still needs the master.
            tabOrig = safTable

            ' The staging name includes the user ID, so different users import into different
            ' tables. A leftover from an earlier run is dropped first.
            tmpTable = "tmpImportCSV" & CStr(_safConnect.UserID)

            masterTmpTable = tmpTable

            _safConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable)
            ' The second read only needs the header line, now split with the final delimiter.
            reader = New StreamReader(fileName, System.Text.Encoding.GetEncoding("Windows-1252"), True)


            firstLine = reader.ReadLine()


            ' attrList holds the header names that become staging columns and field lookups. Its
            ' positions stay aligned with the parsed field arrays.
            attrList = Split(firstLine, delimit).ToList

            attrListS = Split(firstLine, delimit).ToList

            reader.Close()

            ' Blank headers are kept as placeholders so indexes stay aligned, but they are skipped
            ' everywhere later.
            For j = 0 To attrList.Count - 1

                If Len(Trim(attrList(j))) = 0 Then
                Else
                    ' codeColumn stays 0 when no header matches. It supplies the master code
                    ' stored in each detail staging row. The test runs on the raw header, before
                    ' trimming or quote stripping.
                    If attrList(j) = "kood" OrElse attrList(j) = "Code" Then
                        codeColumn = j
                    End If
                    ' A header starting with a quote loses its first and last character, so "Name"
                    ' or 'Name' becomes Name. Other headers are just trimmed.
                    If Left(Trim(attrList(j)), 1) = """" OrElse Left(Trim(attrList(j)), 1) = "'" Then
                        attrList(j) = Mid(Trim(attrList(j)), 2, Len(Trim(attrList(j))) - 2)
                    Else
                        attrList(j) = Trim(attrList(j))
                    End If


                    ' A header starting with # names a detail table. Example: #Lines.Qty gives
                    ' table Lines and field Qty. #Link.Lines.Qty also stores Link at index j*1000
                    ' and maps Link to Lines in linkTables.
                    If Left(Trim(attrList(j)), 1) = "#" Then
                        ' A # header without a dot makes the Mid length negative and throws. The
                        ' empty Catch then leaves that column as a plain master column named as
                        ' trimmed.
                        Try
                            headerTable = Mid(Trim(attrList(j)), 2, InStr(attrList(j), ".", CompareMethod.Text) - 2)
                            ' Removes the table name plus the # and the dot. For #Lines.Qty the
                            ' length is 10; minus 5 and 2 leaves the rightmost 3 characters, Qty.
                            attrList(j) = Right(attrList(j), Len(attrList(j)) - Len(headerTable) - 2)
                            If InStr(attrList(j), ".") > 0 Then

                                tablesIDs.Add(j * 1000, headerTable)
                                headerTable = Left(attrList(j), InStr(attrList(j), ".") - 1)

                                attrList(j) = Right(attrList(j), Len(attrList(j)) - Len(headerTable) - 1)

                                tablesIDs.Add(j, headerTable)
                                If Not linkTables.ContainsKey(tablesIDs(j * 1000)) Then
                                    linkTables.Add(tablesIDs(j * 1000), headerTable)
                                End If

                            Else
                                tablesIDs.Add(j, headerTable)
                            End If
                        Catch
                        End Try
                    Else
                        ' For master columns only the part before the first dot is kept, so Name.x
                        ' imports as Name.
                        If InStr(attrList(j), ".") > 0 Then

                            attrList(j) = Left(attrList(j), InStr(attrList(j), ".") - 1)

                        End If
                        If Left(Trim(attrListS(j)), 1) = """" OrElse Left(Trim(attrListS(j)), 1) = "'" Then
                            attrListS(j) = Mid(Trim(attrListS(j)), 2, Len(Trim(attrListS(j))) - 2)
                        Else
                            attrListS(j) = Trim(attrListS(j))
                        End If


                        attrListS(j) = "[" & Replace(attrListS(j), ".", "#", 1, -1, CompareMethod.Binary) & "]"

                    End If

                    ' Doubles ] so the name can sit inside [ ] in generated SQL; for example a]b
                    ' becomes [a]]b].
                    attrList(j) = Replace(attrList(j), "]", "]]")

                End If
            Next

            Me.Notify("")
            currentDetailTmpTable = ""
            ' Every staged value is written as an N'...' literal, so non-Latin characters survive
            ' into the nvarchar columns.
            unicodePrefix = "N"
            ' Staging layout: row_no holds the file line number, then one nvarchar(2000) column
            ' for each non-blank master header, in header order.
            insertSql = "CREATE TABLE " & tmpTable & " (row_no INT, "
            For j = 0 To attrList.Count - 1
                If Len(Trim(attrList(j))) = 0 Then
                Else
                    If Not tablesIDs.ContainsKey(j) Then

                        insertSql = insertSql & "[" & attrList(j) & "] nvarchar(2000),"

                    Else

                        ' When the column's table is itself a key of linkTables, detailTmpTable is
                        ' not recomputed, and the previous detail column's staging table is
                        ' reused.
                        If Not linkTables.ContainsKey(tablesIDs(j)) Then
                            detailTmpTable = "[" & Replace(tablesIDs(j), "]", "]]") & "_Tmp]"

                        End If


                        ' The first column of a new detail table closes and runs any pending
                        ' detail CREATE TABLE. The new table then starts with row_no and a column
                        ' named after the master table, which will hold the master code.
                        If Not detailTmpTables.ContainsKey(detailTmpTable) Then
                            detailTmpTables.Add(detailTmpTable, detailTmpTable)
                            If multiTables Then
                                detailSql = Left(detailSql, Len(detailSql) - 1) & ")"
                                _safConnect.ExecuteSQL(detailSql, SQLExecuteEnum.SQLExecute_Default)
                            End If
                            ' A leftover staging table of the same name is dropped before being
                            ' recreated. Quotes in the name are doubled for the N'' literal.
                            detailSql = "IF OBJECT_ID (N'" & Replace(detailTmpTable, "'", "''") & "', N'U') IS NOT NULL drop table " & detailTmpTable
                            _safConnect.ExecuteSQL(detailSql)
                            detailSql = "create table " & detailTmpTable & " (row_no INT," & safTable & " nvarchar(2000),"

                            currentDetailTmpTable = detailTmpTable

                            multiTables = True
                        End If


                        ' Only columns of the table opened last are added, so one detail table's
                        ' columns must be adjacent in the header. A column of an earlier table
                        ' that appears after another table has started gets no staging column.
                        If currentDetailTmpTable = detailTmpTable Then
                            detailSql = detailSql & "[" & attrList(j) & "] nvarchar(2000),"
                        End If

                    End If
                End If
            Next
            ' Closes and runs the last pending detail CREATE TABLE, swapping the trailing comma
            ' for the closing parenthesis.
            If multiTables Then
                detailSql = Left(detailSql, Len(detailSql) - 1) & ")"
                _safConnect.ExecuteSQL(detailSql, SQLExecuteEnum.SQLExecute_Default)

            End If

            insertSql = Left(insertSql, Len(insertSql) - 1) & ")"

            _safConnect.ExecuteSQL(insertSql, SQLExecuteEnum.SQLExecute_Default)

            ' TextFieldParser handles delimiters inside double-quoted fields. The manual stripping
            ' below also removes single quotes around values.
            Using parser As New TextFieldParser(fileName, System.Text.Encoding.GetEncoding("Windows-1252"), True)

                parser.TextFieldType = FieldType.Delimited

                parser.SetDelimiters(delimit)


                ' Skips the header. lineNo then counts file lines, so the first data row is stored
                ' with row_no 2.
                parser.ReadLine()

                lineNo = 1


' Jumping back here from the error paths acts as a continue of the While loop.
LNext:

                While Not parser.EndOfData

                    Try
                        allFields = parser.ReadFields

                        If lineNo Mod 100 = 0 Then
                            Me.Notify(SStr(SAFStrings.TableLine, lineNo), False)
                        End If

                        lineNo = lineNo + 1

                        ' A row whose field count differs from the header is logged with its line
                        ' number and not staged. This check keeps attrList(j) valid for every j in
                        ' the field loop below.
                        If (UBound(allFields) + 1) <> attrList.Count Then
                            errText = errText & SStr(SAFStrings.ErrIncorrectFieldCount, lineNo) & vbCrLf
                            GoTo LNext
                        End If


                        ' The master row is written positionally: row_no first, then one literal
                        ' for each non-blank master column in header order, matching the CREATE
                        ' TABLE above.
                        insertSql = "INSERT INTO " & tmpTable & " VALUES ("
                        insertSql = insertSql & lineNo & ","

                        ' Per-row detail state is reset, so each row opens its own INSERT for
                        ' every detail table it touches.
                        detailTmpTables.Clear()
                        currentDetailTmpTable = ""
                        detailSql = ""
                        multiTables = False
                        For j = 0 To UBound(allFields)
                            If Len(Trim(attrList(j))) = 0 Then
                            Else
                                If Not tablesIDs.ContainsKey(j) Then
                                    cellValue = Trim(allFields(j))


                                    ' Strips one pair of matching outer quotes: 'abc' becomes abc,
                                    ' while 'abc or a lone ' stays as is. Inner single quotes are
                                    ' then doubled for the SQL literal.
                                    If (Left(cellValue, 1) = """" OrElse Left(cellValue, 1) = "'") AndAlso Len(cellValue) > 1 AndAlso Right(cellValue, 1) = Left(cellValue, 1) Then
                                        cellValue = Mid(cellValue, 2, Len(cellValue) - 2)
                                    End If

                                    insertSql = insertSql & unicodePrefix & "'" & Replace(cellValue, "'", "''") & "',"

                                Else

                                    If Not linkTables.ContainsKey(tablesIDs(j)) Then
                                        detailTmpTable = "[" & Replace(tablesIDs(j), "]", "]]") & "_Tmp]"

                                    End If


                                    If Not detailTmpTables.ContainsKey(detailTmpTable) Then
                                        detailTmpTables.Add(detailTmpTable, detailTmpTable)
                                        ' A new detail table starting in this row first closes and
                                        ' executes the INSERT of the previous one.
                                        If multiTables Then
                                            detailSql = Left(detailSql, Len(detailSql) - 1) & ")"
                                            _safConnect.ExecuteSQL(detailSql, SQLExecuteEnum.SQLExecute_AddNew)
                                        End If


                                        ' Each detail row begins with the row number and the
                                        ' master code from codeColumn, which later ties it back to
                                        ' the master record.
                                        cellValue = Trim(allFields(codeColumn))


                                        If (Left(cellValue, 1) = """" OrElse Left(cellValue, 1) = "'") AndAlso Len(cellValue) > 1 AndAlso Right(cellValue, 1) = Left(cellValue, 1) Then
                                            cellValue = Mid(cellValue, 2, Len(cellValue) - 2)
                                        End If
                                        currentDetailTmpTable = detailTmpTable
                                        ' Values follow the order in which the detail columns were
                                        ' created, so the positional VALUES list lines up with
                                        ' them.
                                        detailSql = "insert into " & detailTmpTable & " values (" & lineNo & "," & unicodePrefix & "'" & Replace(cellValue, "'", "''") & "',"
                                        multiTables = True
                                    End If


                                    If currentDetailTmpTable = detailTmpTable Then

                                        cellValue = Trim(allFields(j))


                                        If (Left(cellValue, 1) = """" OrElse Left(cellValue, 1) = "'") AndAlso Len(cellValue) > 1 AndAlso Right(cellValue, 1) = Left(cellValue, 1) Then
                                            cellValue = Mid(cellValue, 2, Len(cellValue) - 2)
                                        End If
                                        detailSql = detailSql & unicodePrefix & "'" & Replace(cellValue, "'", "''") & "',"
                                    End If
                                End If
                            End If
                        Next
                        ' Runs the detail INSERT still pending for this row.
                        If multiTables Then
                            detailSql = Left(detailSql, Len(detailSql) - 1) & ")"
                            _safConnect.ExecuteSQL(detailSql, SQLExecuteEnum.SQLExecute_AddNew)
                            multiTables = False
                        End If
                        ' The master row is inserted after the row's detail inserts.
                        insertSql = Left(insertSql, Len(insertSql) - 1) & ")"

                        _safConnect.ExecuteSQL(insertSql, SQLExecuteEnum.SQLExecute_AddNew)

                    Catch ex As MalformedLineException

                        ' A line the parser cannot split, such as one with an unclosed quote, is
                        ' logged with the exception message and skipped.
                        errText = errText & "Line " & ex.Message & "is not valid and will be skipped." & vbCrLf

                        GoTo LNext
                    End Try

                End While


            End Using

            Me.Notify(SStr(SAFStrings.TableImport))

            ' The loop runs once for most targets. It makes a second pass only when the target is
            ' WRPerson, whose staged data is then also applied to EREmployee.
            Do

                passNo = passNo + 1


                ' A fresh object of the target table supplies the field metadata used to map
                ' headers to fields.
                safObject = _safConnect.Parent.NewObject(safTable)


                ' Keys are upper-cased field names, and lookups ignore case, so fields("CODE")
                ' finds Code.
                fields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                insertSql = ""
                dateUpdateList = ""

                ' Builds SET lists against alias A (target) and B (staging): insertSql for
                ' ordinary fields and dateUpdateList for dates. fields maps each field to its
                ' bracketed staging column.
                For j = 0 To attrList.Count - 1

                    If Len(Trim(attrList(j))) = 0 Then
                    Else

                        fld = Nothing

                        If Not tablesIDs.ContainsKey(j) Then
                            ' Lookup order: exact name, then the name translated from the
                            ' connection language to the current one, then those two with a U_
                            ' prefix, then with an I_ prefix. The first match wins.
                            If safObject.Fields.Exists(attrList(j)) Then
                                fld = safObject.Fields.Item(attrList(j))
                            ElseIf safObject.Fields.Exists(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                                fld = safObject.Fields.Item(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                            ElseIf safObject.Fields.Exists("U_" & attrList(j)) Then
                                fld = safObject.Fields.Item("U_" & attrList(j))
                            ElseIf safObject.Fields.Exists("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                                fld = safObject.Fields.Item("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                            ElseIf safObject.Fields.Exists("I_" & attrList(j)) Then
                                fld = safObject.Fields.Item("I_" & attrList(j))
                            ElseIf safObject.Fields.Exists("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                                fld = safObject.Fields.Item("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                            Else
                                ' Unmatched headers are reported, except for EREmployee and
                                ' WRPerson, whose two passes share one header set.
                                If Not (safTable = "EREmployee" Or safTable = "WRPerson") Then
                                    errText = errText & SStr(SAFStrings.MissingField) & safTable & "->" & attrList(j) & vbCrLf
                                End If

                            End If
                            If Not fld Is Nothing Then

                                ' Only Auto fields get a SET item. Code and DXCode get none, since
                                ' the insert of missing codes writes them and Code is the join
                                ' key. Non-Auto fields still enter fields, where they can drive
                                ' link updates.
                                If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Auto) Then
                                    If fld.Name <> "Code" AndAlso fld.Name <> "DXCode" Then
                                        If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                            dateUpdateList = dateUpdateList & fld.Name
                                        Else
                                            insertSql = insertSql & fld.Name
                                        End If


                                        ' Overwrite assigns the staged value with a conversion.
                                        ' Example: a numeric cell "1,5" becomes 1.5 after the
                                        ' comma is replaced and the text is cast to FLOAT. Dates
                                        ' use CONVERT style 104, day.month.year.
                                        If overwriteExist Then
                                            If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Numeric) Then
                                                insertSql = insertSql & " = CAST(Replace(B.[" & attrList(j) & "],',','.') AS FLOAT),"

                                            ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                                dateUpdateList = dateUpdateList & " = Convert(datetime,B.[" & attrList(j) & "],104),"

                                            ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr) Then
                                                insertSql = insertSql & " = CAST(B.[" & attrList(j) & "] AS NVARCHAR(2000)),"


                                            ElseIf fld.FType = SAFDataType.SAFDataType_Bit Then

                                                ' Bit fields read '0', 'No' and 'Ei' as 0 and any
                                                ' other text as 1. Unlike the other master types,
                                                ' bit columns are assigned the same way in both
                                                ' modes.
                                                insertSql = insertSql & " = CASE WHEN CAST(B.[" & attrList(j) & "] AS NVARCHAR(2000)) In (N'0', N'No', N'Ei') THEN 0 ELSE 1 END,"

                                            Else
                                                insertSql = insertSql & " = B.[" & attrList(j) & "],"

                                            End If


                                        Else

                                            ' Keep-existing mode only fills empty targets. That
                                            ' means numeric 0 or NULL, a date that is NULL or in a
                                            ' year up to 1900, a string that is NULL or equals the
                                            ' field default, and any other type NULL or equal to
                                            ' the default.
                                            If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Numeric) Then
                                                insertSql = insertSql & " = CASE WHEN isnull(A." & fld.Name & ", 0) = 0 THEN CAST(Replace(B.[" & attrList(j) & "],',','.') AS FLOAT) ELSE A." & fld.Name & " END,"


                                            ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                                dateUpdateList = dateUpdateList & " = case when A." & fld.Name & " Is Null OR Year(A." & fld.Name & ") <= 1900 then Convert(datetime,B.[" & attrList(j) & "],104) else A." & fld.Name & " end,"

                                            ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr) Then
                                                insertSql = insertSql & " = CASE WHEN (A." & fld.Name & " Is Null) OR RTrim(CAST(A." & fld.Name & " AS NVARCHAR(2000))) = '" & fld.DefaultValue & "' THEN CAST(B.[" & attrList(j) & "] AS NVARCHAR(2000)) ELSE A." & fld.Name & " END,"


                                            ElseIf fld.FType = SAFDataType.SAFDataType_Bit Then

                                                insertSql = insertSql & " = CASE WHEN CAST(B.[" & attrList(j) & "] AS NVARCHAR(2000)) In ('0', 'No', 'Ei') THEN 0 ELSE 1 END,"

                                            Else
                                                insertSql = insertSql & " = CASE WHEN (A." & fld.Name & " Is Null) OR A." & fld.Name & " = " & fld.DefaultValue & " THEN B.[" & attrList(j) & "] ELSE A." & fld.Name & " END,"

                                            End If


                                        End If
                                    End If
                                End If
                                ' Add throws when a second header maps to the same field. The
                                ' outer Catch then reports an import error, and nothing after this
                                ' point runs.
                                fields.Add(UCase(fld.Name), "[" & attrList(j) & "]")
                            End If
                        End If

                    End If
                Next

                ' Drops the trailing comma that each SET item ends with.
                If Len(insertSql) > 0 Then
                    insertSql = Left(insertSql, Len(insertSql) - 1)

                End If


                If Len(dateUpdateList) > 0 Then

                    dateUpdateList = Left(dateUpdateList, Len(dateUpdateList) - 1)

                End If

                ' Rows cannot be matched without a mapped Code field, so the import stops; only
                ' WRPersonAccount may lack one.
                If Not fields.ContainsKey("CODE") AndAlso safTable <> "WRPersonAccount" Then
                    MsgBox(SStr(SAFStrings.ErrCodeFieldMissing))
                    Exit Function
                End If


                Me.Notify()

                ' The index on the staging code column is created only in the first pass, since a
                ' second pass reuses the same staging table.
                If passNo = 1 AndAlso fields.ContainsKey("CODE") Then
                    _safConnect.ExecuteSQL("CREATE INDEX IX_Code ON " & tmpTable & " (" & fields("CODE") & ")")

                End If
                Me.Notify()




                ' Creates one record for each distinct non-blank staged code not yet in the
                ' target, with Code and DXCode both set to that code. The updates that follow then
                ' find every row by Code.
                _safConnect.ExecuteSQL("INSERT INTO " & safTable & "(Code, DXCode) SELECT DISTINCT A." & fields("CODE") & ", A." & fields("CODE") & " FROM " & tmpTable & " A WHERE RTrim(A." & fields("CODE") & ") <> '' AND Not Exists (SELECT * FROM " & safTable & " X WHERE X.Code = A." & fields("CODE") & ")")

                Me.Notify()

                If Len(insertSql) > 0 Then
                    ' One statement updates every target record that has a staged row with the
                    ' same code.
                    _safConnect.ExecuteSQL("UPDATE A SET " & insertSql & " FROM " & safTable & " A, " & tmpTable & " B  WHERE A.Code = B." & fields("CODE"))
                End If


                ' Date fields are updated by a separate statement after the other fields.
                If Len(dateUpdateList) > 0 Then
                    _safConnect.ExecuteSQL("UPDATE  A SET " & dateUpdateList & " FROM " & safTable & " A inner join " & tmpTable & " B on A.Code=B." & fields("CODE"))
                End If
                Me.Notify()

                ' For each mapped field, a foreign-key column named ID... or I_... is swapped for
                ' the Table-type field whose LinkProperty.Value is that column. The staged code
                ' can then be looked up in the linked table.
                For Each key In fields.Keys
                    fld = safObject.Fields.Item(key)
                    If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_IsForeignKey) Then
                        If fld.Name <> "ID" And (Left(fld.Name, 2) = "ID" OrElse Left(fld.Name, 2) = "I_") Then
                            ' This For Each reuses fld as its variable. If no field matched, fld
                            ' afterwards holds the last field, so the next check restores the
                            ' original one.
                            For Each fld In safObject.Fields
                                If fld.FType = SAFDataType.SAFDataType_Table AndAlso fld.LinkProperty.Value = key Then
                                    Exit For
                                End If
                            Next
                            If Not (fld.FType = SAFDataType.SAFDataType_Table AndAlso fld.LinkProperty.Value = key) Then fld = safObject.Fields.Item(key)
                        End If
                    End If
                    If fld.FType = SAFDataType.SAFDataType_Table Then
                        Me.Notify(SStr(SAFStrings.LinkImport, fields(key)), False)

                        ' The NotUpdatable flag sets the direction. With it, the linked record C
                        ' gets A's value in its LinkProperty.Name column; without it, A's
                        ' LinkProperty.Value column gets C's LinkProperty.Name. C is found by Code
                        ' equal to the staged code.
                        If (fld.LinkAttributes And EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable) = EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable Then
                            linkColumn = fld.LinkProperty.Name
                            sourceColumn = fld.LinkProperty.Value
                            updateAlias = "C"
                            sourceAlias = "A"
                        Else
                            linkColumn = fld.LinkProperty.Value
                            sourceColumn = fld.LinkProperty.Name
                            updateAlias = "A"
                            sourceAlias = "C"
                        End If

                        ' Blank staged codes are skipped in both modes. Without overwrite, only
                        ' links that are 0 or Null are set.
                        _safConnect.ExecuteSQL("UPDATE " & updateAlias & " SET " & linkColumn & " = " & sourceAlias & "." & sourceColumn & " FROM " & safTable & " A, " & tmpTable & " B, " & fld.LinkObject & " C  WHERE A.Code = B." & fields("CODE") & " AND C.Code = B." & fields(key) & " AND RTrim(B." & fields(key) & ") <> ''" & If(Not overwriteExist, " AND (A." & linkColumn & " = 0 OR A." & linkColumn & " Is Null)", ""))
                        ' In overwrite mode, for updatable links, a staged blank or '0' clears the
                        ' link to Null.
                        If overwriteExist AndAlso (fld.LinkAttributes And EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable) <> EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable Then
                            _safConnect.ExecuteSQL("UPDATE A SET " & linkColumn & " = Null FROM " & safTable & " A, " & tmpTable & " B WHERE A.Code = B." & fields("CODE") & " AND RTrim(B." & fields(key) & ") In ('', '0')")

                        End If
                        ' Lists distinct staged codes that have no record in the linked table and
                        ' adds them to the error text under the column name.
                        missingCodes = _safConnect.Parent.InitObject("SELECT DISTINCT A." & fields(key) & " AS C FROM " & tmpTable & " A WHERE RTrim(" & fields(key) & ") <> ''AND Not Exists (SELECT * FROM " & fld.LinkObject & " X WHERE X.Code = A." & fields(key) & ") ORDER BY 1", "", "", "", SAFRecordSetType.SAFRecordSetType_MDO)
                        If Not missingCodes.EOF Then
                            errText = errText & SStr(SAFStrings.ErrInvalidLink, fields(key)) & vbCrLf

                            Do While Not missingCodes.EOF
                                errText = errText & vbTab & CStr(missingCodes.Field("C")) & vbCrLf

                                missingCodes.NextRec()
                            Loop

                            errText = errText & vbCrLf
                        End If
                    End If
                Next

                ' WRPerson switches to EREmployee and repeats the loop once. A target of
                ' EREmployee from the start gets only one pass.
                If safTable = "EREmployee" Or safTable = "WRPerson" Then
                    If safTable = "WRPerson" Then
                        safTable = "EREmployee"
                        If passNo = 1 Then
                            Continue Do
                        End If
                    End If
                    ' Runs only on the second pass, after EREmployee has received the staged rows.
                    ' It gives each WRPerson without IDEREmployee the ID of the EREmployee with
                    ' the same Code.
                    If passNo > 1 Then
                        _safConnect.ExecuteSQL("UPDATE P SET IDEREmployee = E.ID FROM WRPerson P, EREmployee E WHERE P.Code = E.Code AND P.IDEREmployee Is Null")

                    End If
                ElseIf safTable = "GRArticle" Then

                    ' For GRArticle, empty values are filled from user options via
                    ' dbo.getUserOption. QuantityType maps 'Balance', 'Batch' and 'Series' to 'B',
                    ' 'P' and 'S', and to 'B' otherwise.
                    _safConnect.ExecuteSQL("UPDATE A SET " &
                                           "IDGRUnit = isnull(A.IDGRUnit, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'GRUnit', NULL))), " &
                                           "IDGRArticlePriceCat = isnull(A.IDGRArticlePriceCat, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'GRArticlePriceCat', NULL))), " &
                                           "IDStoreAccount = isnull(A.IDStoreAccount, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'StoreAccount', NULL))), " &
                                           "IDExpenseAccount = isnull(A.IDExpenseAccount, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'ExpenseAccount', NULL))), " &
                                           "IDRealExpenseAccount = isnull(A.IDRealExpenseAccount, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'RealExpenseAccount', NULL))), " &
                                           "IDRealAccount = isnull(A.IDRealAccount, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'RealAccount', NULL))), " &
                                           "IDGRTax = isnull(A.IDGRTax, (dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'GRTax', NULL))), " &
                                           "ArticleType = CASE WHEN isnull(A.ArticleType, N'') = N'' THEN left(dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'ArticleType', N'G'), 1) ELSE A.ArticleType END, " &
                                           "QuantityType = CASE WHEN isnull(A.QuantityType, N'') = N'' THEN CASE dbo.getUserOption(dbo.getUserID(), N'GRArticle', N'QuantityType', N'B') WHEN N'Balance' THEN N'B' WHEN N'Batch' THEN N'P' WHEN N'Series' THEN N'S' ELSE N'B' END ELSE A.QuantityType END" &
                                           " FROM GRArticle A " &
                                           " INNER JOIN " & tmpTable & " B ON A.Code = B." & fields("CODE"), SQLExecuteEnum.SQLExecute_Default)

                End If

                ' Leaves the loop after this pass unless the Continue Do above ran.
                Exit Do
            Loop


            ' Detail phase, one iteration per detail staging table. safTable and tmpTable now name
            ' the detail table, while tabOrig and masterTmpTable keep the master.
            For col = 0 To detailTmpTables.Count - 1

                detailTmpTable = detailTmpTables.Keys(col)

                ' Strips "[" and "_Tmp]" from the staging name. [Lines_Tmp] has length 11, so Mid
                ' from 2 for 5 characters gives Lines, which is then translated from English to
                ' the current language.
                englishTableName = Mid(detailTmpTable, 2, Len(detailTmpTable) - 6)
                safTable = Me._safConnect.Parent.Translate(englishTableName, SAFLanguageEnum.SAFLanguage_EN, SAFLanguageEnum.SAFLanguage_Current)
                tmpTable = detailTmpTable
                safObject = _safConnect.Parent.NewObject(safTable)

                fields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)


                detailUpdates = ""
                detailValues = ""
                detailColumns = ""

                linkUpdates = ""

                linkTable = ""

                ' Counts the numbered groups of detail columns in the header. It starts at 1, so
                ' group 1 is always processed.
                maxDetailNo = 1

                For j = 0 To attrList.Count - 1

                    fld = Nothing
                    detailField = ""

                    detailValue = ""

                    ' Selects this detail table's columns by comparing their translated table
                    ' name. Columns of a linked table fall to the ElseIf below.
                    If tablesIDs.ContainsKey(j) AndAlso Me._safConnect.Parent.Translate(tablesIDs(j), SAFLanguageEnum.SAFLanguage_EN, SAFLanguageEnum.SAFLanguage_Current) = safTable Then

                        If tablesIDs.ContainsKey(j * 1000) Then
                            linkTable = tablesIDs(j * 1000)
                        End If

                        ' Headers carry a group suffix such as Qty#2. Only group 1 is mapped, with
                        ' the suffix cut to give Qty. Higher groups only raise maxDetailNo and are
                        ' skipped, since the SQL is built once with ### and reused for each group.
                        If InStr(attrList(j), "#", CompareMethod.Text) > 0 Then

                            detailNo = CInt(Right(attrList(j), Len(attrList(j)) - InStrRev(attrList(j), "#", -1, CompareMethod.Text)))
                            If detailNo = 1 Then
                                attrList(j) = Left(attrList(j), InStr(attrList(j), "#", CompareMethod.Text) - 1)
                            Else
                                If detailNo > maxDetailNo Then
                                    maxDetailNo = detailNo
                                End If
                                GoTo Nexti
                            End If
                        End If

                        If safObject.Fields.Exists(attrList(j)) Then
                            fld = safObject.Fields.Item(attrList(j))
                        ElseIf safObject.Fields.Exists(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = safObject.Fields.Item(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        ElseIf safObject.Fields.Exists("U_" & attrList(j)) Then
                            fld = safObject.Fields.Item("U_" & attrList(j))
                        ElseIf safObject.Fields.Exists("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = safObject.Fields.Item("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        ElseIf safObject.Fields.Exists("I_" & attrList(j)) Then
                            fld = safObject.Fields.Item("I_" & attrList(j))
                        ElseIf safObject.Fields.Exists("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = safObject.Fields.Item("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        Else
                            If Not (safTable = "EREmployee" Or safTable = "WRPerson") Then
                                errText = errText & SStr(SAFStrings.MissingField) & safTable & "->" & attrList(j) & vbCrLf
                            End If
                        End If

                        If Not fld Is Nothing Then
                            If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Auto) Then
                                If fld.Name <> "Code" And fld.Name <> "DXCode" Then

                                    ' SET items mirror the master ones but read B.[name###]. ###
                                    ' later becomes #1, #2 and so on, matching headers like Qty#1
                                    ' and Qty#2.
                                    detailUpdates = detailUpdates & fld.Name
                                    If overwriteExist Then

                                        If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Numeric) Then
                                            detailUpdates = detailUpdates & " = CAST(Replace(B.[" & attrList(j) & "###],',','.') AS FLOAT),"

                                        ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                            detailUpdates = detailUpdates & " = Convert(datetime,B.[" & attrList(j) & "###],104),"

                                        ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr) Then
                                            detailUpdates = detailUpdates & " = CAST(B.[" & attrList(j) & "###] AS NVARCHAR(2000)),"


                                        ElseIf fld.FType = SAFDataType.SAFDataType_Bit Then

                                            detailUpdates = detailUpdates & " = CASE WHEN CAST(B.[" & attrList(j) & "###] AS NVARCHAR(2000)) In ('0', 'No', 'Ei') THEN 0 ELSE 1 END,"

                                        Else
                                            detailUpdates = detailUpdates & " = B.[" & attrList(j) & "###],"

                                        End If


                                    Else
                                        If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Numeric) Then
                                            detailUpdates = detailUpdates & " = CASE WHEN isnull(A." & fld.Name & ", 0) = 0 THEN CAST(Replace(B.[" & attrList(j) & "###],',','.') AS FLOAT) ELSE A." & fld.Name & " END,"


                                        ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                            detailUpdates = detailUpdates & " = CASE WHEN (A." & fld.Name & " Is Null) OR Year(A." & fld.Name & ") <= 1900 THEN Convert(datetime,B.[" & attrList(j) & "###],104) ELSE A." & fld.Name & " END,"

                                        ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr) Then
                                            detailUpdates = detailUpdates & " = CASE WHEN (A." & fld.Name & " Is Null) OR RTrim(CAST(A." & fld.Name & " AS NVARCHAR(2000))) = '" & fld.DefaultValue & "' THEN CAST(B.[" & attrList(j) & "###] AS NVARCHAR(2000)) ELSE A." & fld.Name & " END,"
                                        ElseIf fld.FType = SAFDataType.SAFDataType_Bit Then
                                            detailUpdates = detailUpdates & " = CASE WHEN (A." & fld.Name & " Is Null) OR A." & fld.Name & " = 0 THEN (CASE WHEN CAST(B.[" & attrList(j) & "###] AS NVARCHAR(2000)) In ('0', 'No', 'Ei') THEN 0 ELSE 1 END) ELSE A." & fld.Name & " END,"

                                        Else
                                            detailUpdates = detailUpdates & " = CASE WHEN (A." & fld.Name & " Is Null) OR A." & fld.Name & " = " & fld.DefaultValue & " THEN B.[" & attrList(j) & "###] ELSE A." & fld.Name & " END,"

                                        End If


                                    End If
                                End If
                            End If
                            fields.Add(UCase(fld.Name), "[" & attrList(j) & "]")
                        End If
                    ElseIf linkTables.Count > 0 AndAlso tablesIDs.ContainsKey(j) AndAlso linkTables.ContainsKey(tablesIDs(j)) AndAlso Me._safConnect.Parent.Translate(tablesIDs(j), SAFLanguageEnum.SAFLanguage_EN, SAFLanguageEnum.SAFLanguage_Current) = linkTable Then

                        ' A linked table's columns are mapped against an object of that table.
                        ' Their values become SET items for the link table, read from alias D, the
                        ' detail staging table.
                        detailObject = _safConnect.Parent.NewObject(tablesIDs(j))

                        If InStr(attrList(j), "#", CompareMethod.Text) > 0 Then

                            detailNo = CInt(Right(attrList(j), Len(attrList(j)) - InStrRev(attrList(j), "#", -1, CompareMethod.Text)))
                            If detailNo = 1 Then
                                attrList(j) = Left(attrList(j), InStr(attrList(j), "#", CompareMethod.Text) - 1)
                            Else
                                If detailNo > maxDetailNo Then
                                    maxDetailNo = detailNo
                                End If
                                GoTo Nexti
                            End If
                        End If

                        If detailObject.Fields.Exists(attrList(j)) Then
                            fld = detailObject.Fields.Item(attrList(j))
                        ElseIf detailObject.Fields.Exists(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = detailObject.Fields.Item(Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        ElseIf detailObject.Fields.Exists("U_" & attrList(j)) Then
                            fld = detailObject.Fields.Item("U_" & attrList(j))
                        ElseIf detailObject.Fields.Exists("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = detailObject.Fields.Item("U_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        ElseIf detailObject.Fields.Exists("I_" & attrList(j)) Then
                            fld = detailObject.Fields.Item("I_" & attrList(j))
                        ElseIf detailObject.Fields.Exists("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current)) Then
                            fld = detailObject.Fields.Item("I_" & Me._safConnect.Parent.Translate(attrList(j), _safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnect_LanguageType), SAFLanguageEnum.SAFLanguage_Current))
                        Else
                            If Not (safTable = "EREmployee" Or safTable = "WRPerson") Then
                                errText = errText & SStr(SAFStrings.MissingField) & safTable & "->" & attrList(j) & vbCrLf
                            End If
                        End If

                        If Not fld Is Nothing Then
                            If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Auto) Then
                                If fld.Name <> "Code" And fld.Name <> "DXCode" Then

                                    detailField = fld.Name

                                    If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Numeric) Then
                                        detailValue = "CAST(Replace(D.[" & attrList(j) & "###],',','.') AS FLOAT)"

                                    ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_Date) Then
                                        detailValue = "Convert(datetime,D.[" & attrList(j) & "###],104)"

                                    ElseIf fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_AutoStr) Then
                                        detailValue = "CAST(D.[" & attrList(j) & "###] AS NVARCHAR(2000))"

                                    ElseIf fld.FType = SAFDataType.SAFDataType_Bit Then
                                        detailValue = "CASE WHEN CAST(D.[" & attrList(j) & "###] AS NVARCHAR(2000)) In ('0', 'False', 'No', 'Ei') THEN 0 ELSE 1 END"

                                    Else
                                        detailValue = "D.[" & attrList(j) & "###]"

                                    End If

                                    detailColumns = detailColumns & "," & detailField
                                    detailValues = detailValues & detailValue & ","
                                    linkUpdates = linkUpdates & detailField & "=" & detailValue & ","
                                End If
                            ElseIf fld.FType = SAFDataType.SAFDataType_Table AndAlso (fld.LinkAttributes And 16384) = 16384 Then
                                linkColumn = fld.LinkProperty.Value
                                sourceColumn = fld.LinkProperty.Name
                                detailField = linkColumn
                                detailValue = "(SELECT TOP 1 " & sourceColumn & " FROM " & attrList(j) & " WHERE Code = D.[" & attrList(j) & "###])"

                                detailColumns = detailColumns & "," & detailField
                                detailValues = detailValues & detailValue & ","
                                linkUpdates = linkUpdates & detailField & "=" & detailValue & ","
                            End If
                        End If
                    End If
Nexti:
                Next

                If Len(detailUpdates) > 0 Then

                    detailUpdates = Left(detailUpdates, Len(detailUpdates) - 1)
                End If


                If Len(detailValues) > 0 Then

                    detailValues = Left(detailValues, Len(detailValues) - 1)

                    detailValues = ", " & detailValues

                End If

                If Len(linkUpdates) > 0 Then

                    linkUpdates = Left(linkUpdates, Len(linkUpdates) - 1)

                End If

                ' A detail table also needs a mapped Code field, since its records are matched by
                ' code; otherwise the import stops.
                If Not fields.ContainsKey("CODE") Then
                    MsgBox(SStr(SAFStrings.ErrCodeFieldMissing))
                    Exit Function
                End If


                Me.Notify()

                ' Runs the inserts and updates once per group. For group 2, fields("CODE") such as
                ' [Code] becomes [Code#2].
                For detailIndex = 1 To maxDetailNo

                    ' Creates a detail record for each distinct non-empty group code not yet
                    ' present, as the master insert does.
                    _safConnect.ExecuteSQL("INSERT INTO " & safTable & "(Code, DXCode) SELECT DISTINCT A." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & ", A." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & " FROM " & tmpTable & " A WHERE A." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & "<>'' and Not Exists (SELECT * FROM " & safTable & " X WHERE X.Code = A." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & ")")

                    Me.Notify()

                    ' The ### placeholders built once above become this group's #n suffix.
                    detailUpdateList = Replace(detailUpdates, "###", "#" & detailIndex)

                    If Len(detailUpdateList) > 0 Then

                        _safConnect.ExecuteSQL("UPDATE A SET " & detailUpdateList & " FROM " & safTable & " A, " & tmpTable & " B  WHERE A.Code = B." & Replace(fields("CODE"), "]", "#" & detailIndex & "]"))
                    End If


                    linkUpdateList = Replace(linkUpdates, "###", "#" & detailIndex)
                    ' masterIdColumn is the link table's column pointing to the master, normally
                    ' id plus the master table name. WRPayAccountRel under WRPayAccount uses
                    ' IDNOTCOUNTWRPAYACCOUNT instead.
                    If linkTable <> "" Then
                        If linkTable = "WRPayAccountRel" AndAlso tabOrig = "WRPayAccount" Then
                            masterIdColumn = "IDNOTCOUNTWRPAYACCOUNT"
                        Else
                            masterIdColumn = "id" & tabOrig
                        End If

                        ' New link rows are tagged in sys_flags with row_no plus the group number
                        ' followed by six zeros; row 5 in group 2 gives 2000000 + 5 = 2000005. The
                        ' tag lets the next UPDATE find each new row's staging row. The Not Exists
                        ' tests skip master/detail pairs already linked and tags already present.
                        sql = "insert into " & linkTable & " (sys_flags, " & masterIdColumn & ") select distinct (c.row_no + " & detailIndex & "000000), a.id from " & tabOrig & " a inner join " & masterTmpTable & " c on c.[" & attrList(codeColumn) & "]=a.code inner join " & tmpTable & " d on d.row_no=c.row_no inner join " & safTable & " b on b.code=d." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & " where d." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & "<>'' and Not Exists  (SELECT * FROM " & linkTable & " X WHERE X." & masterIdColumn & " = A.id and X.id" & safTable & " =b.id) and Not Exists (SELECT * FROM " & linkTable & " X WHERE X.sys_flags = (c.row_no + " & detailIndex & "000000))"
                        _safConnect.ExecuteSQL(sql)
                        ' Sets the detail record ID on each tagged link row, found through its
                        ' staging row.
                        sqlUpdate = "update a set id" & safTable & " = b.id from " & linkTable & " a inner join " & tmpTable & " d on (d.row_no + " & detailIndex & "000000)=a.sys_flags inner join " & safTable & " b on b.code=d." & Replace(fields("CODE"), "]", "#" & detailIndex & "]")
                        _safConnect.ExecuteSQL(sqlUpdate)

                        ' Copies the linked columns onto link rows that join back through the
                        ' master code and this group's detail code.
                        sql = "update a set " & linkUpdateList & " from " & linkTable & " a  inner join " & tabOrig & " aa on aa.id=a." & masterIdColumn & " inner join " & masterTmpTable & " c on c.[" & attrList(codeColumn) & "]=aa.code  inner join " & tmpTable & " d on d.row_no=c.row_no  inner join " & safTable & " b on (a.id" & safTable & "=b.id and b.code=d." & Replace(fields("CODE"), "]", "#" & detailIndex & "])")

                    Else
                        ' Without a link table, the detail record points straight at the master.
                        ' Its id<master> column gets the master ID found through the staging
                        ' column named after the master table, which holds the master code.
                        sql = "update a set id" & tabOrig & "=C.ID  from " & safTable & " A, " & tmpTable & " B, " & tabOrig & " C" & "  where C.Code=B." & tabOrig & " and A.Code=B." & Replace(fields("CODE"), "]", "#" & detailIndex & "]")
                    End If
                    _safConnect.ExecuteSQL(sql)
                    Me.Notify()

                    ' Resolves links for each group as for the master, with every staged column
                    ' name suffixed by the group number.
                    For Each key In fields.Keys
                        fld = safObject.Fields.Item(key)
                        If fld.Attributes(ISAFFieldAttributeEnum.SAFObjectField_IsForeignKey) Then
                            If fld.Name <> "ID" Then
                                If Left(fld.Name, 2) = "ID" OrElse Left(fld.Name, 2) = "I_" Then
                                    For Each fld In safObject.Fields
                                        If fld.FType = SAFDataType.SAFDataType_Table AndAlso fld.LinkProperty.Value = key Then
                                            Exit For
                                        End If
                                    Next
                                    If Not (fld.FType = SAFDataType.SAFDataType_Table AndAlso fld.LinkProperty.Value = key) Then fld = safObject.Fields.Item(key)
                                End If
                            End If
                        End If
                        If fld.FType = SAFDataType.SAFDataType_Table Then
                            Me.Notify(SStr(SAFStrings.LinkImport, fields(key)), False)

                            If (fld.LinkAttributes And EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable) = EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable Then
                                linkColumn = fld.LinkProperty.Name
                                sourceColumn = fld.LinkProperty.Value
                                updateAlias = "C"
                                sourceAlias = "A"
                            Else
                                linkColumn = fld.LinkProperty.Value
                                sourceColumn = fld.LinkProperty.Name
                                updateAlias = "A"
                                sourceAlias = "C"
                            End If


                            ' Same statement as in the master phase, with each staged column
                            ' replaced by its group column.
                            _safConnect.ExecuteSQL("UPDATE " & updateAlias & " SET " & linkColumn & " = " & sourceAlias & "." & sourceColumn & " FROM " & safTable & " A, " & tmpTable & " B, " & fld.LinkObject & " C  WHERE A.Code = B." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & " AND C.Code = B." & Replace(fields(key), "]", "#" & detailIndex & "]") & " AND RTrim(B." & Replace(fields(key), "]", "#" & detailIndex & "]") & ") <> ''" & If(Not overwriteExist, " AND (A." & linkColumn & " = 0 OR A." & linkColumn & " Is Null)", ""))
                            If overwriteExist AndAlso (fld.LinkAttributes And EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable) <> EnumSAFFieldLinkAttribute__1.SAFLinkAttr_NotUpdatable Then
                                _safConnect.ExecuteSQL("UPDATE A SET " & linkColumn & " = Null  FROM " & safTable & " A, " & tmpTable & " B WHERE A.Code = B." & Replace(fields("CODE"), "]", "#" & detailIndex & "]") & " AND RTrim(B." & Replace(fields(key), "]", "#" & detailIndex & "]") & ") In ('', '0')")


                            End If
                            missingCodes = _safConnect.Parent.InitObject("SELECT DISTINCT A." & Replace(fields(key), "]", "#" & detailIndex & "]") & " AS C FROM " & tmpTable & " A WHERE RTrim(" & Replace(fields(key), "]", "#" & detailIndex & "]") & ") <> ''AND Not Exists (SELECT * FROM " & fld.LinkObject & " X WHERE X.Code = A." & Replace(fields(key), "]", "#" & detailIndex & "]") & ") ORDER BY 1", "", "", "", SAFRecordSetType.SAFRecordSetType_MDO)
                            If Not missingCodes.EOF Then
                                errText = errText & SStr(SAFStrings.ErrInvalidLink, Replace(fields(key), "]", "#" & detailIndex & "]")) & vbCrLf
                                Do While Not missingCodes.EOF
                                    errText = errText & vbTab & CStr(missingCodes.Field("C")) & vbCrLf
                                    missingCodes.NextRec()
                                Loop
                                errText = errText & vbCrLf
                            End If
                        End If
                    Next

                Next


            Next


            ' Resets sys_flags on the last link table used, removing the row tags set above.
            If linkTable <> "" Then
                _safConnect.ExecuteSQL("UPDATE " & linkTable & " SET SYS_FLAGS = 0")

            End If

            ' Only the master staging table is dropped here. Detail staging tables remain until a
            ' later import with the same detail table drops and recreates them.
            If masterTmpTable <> "" Then
                _safConnect.ExecuteSQL("DROP TABLE " & masterTmpTable)

            End If


            ' Field-count, missing-field and invalid-link messages go to a log file. By this point
            ' the data changes have already been applied.
            If Len(errText) > 0 Then

                ' The log sits beside the input file: for items.csv, Left keeps "items." and
                ' err.txt is added, giving items.err.txt. Text is appended, so errors from earlier
                ' runs remain. A name without a dot gives just err.txt.
                Using sw As StreamWriter = File.AppendText(Left(fileName, InStrRev(fileName, ".", , CompareMethod.Text)) & "err.txt")
                    sw.Write(errText)
                    sw.Close()
                End Using

                MsgBox(SStr(SAFStrings.ImportErrorFormat, Left(fileName, InStrRev(fileName, ".", , CompareMethod.Text)) & "err.txt"))
            Else
                MsgBox(SStr(SAFStrings.ImportOK))
            End If


            ' Logged errors do not change the return value, so this also runs when the log was
            ' written.
            Return True

        Catch ex As Exception

            ' -7777 is the number Notify raises when the callback asks to stop, so it is reported
            ' as a cancellation rather than as an error.
            If Err.Number = -7777 Then
                MsgBox(SStr(SAFStrings.ErrImportCanceled))
            Else
                MsgBox(SStr(SAFStrings.ImportError, Err.Description))
            End If
        End Try
        ' Reached only after an exception, so failures return Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Sends progress to the callback: increment=True advances the progress bar and False sets
    ''' status text. A False reply raises -7777, which unwinds ImportData into its Catch as a
    ''' cancel. Does nothing without a callback.
    ''' </summary>
    Private Sub Notify(Optional ByVal msg As String = "", Optional ByVal increment As Boolean = True)

        If Not Me._callback Is Nothing Then
            If Me._callback.Notify(1001, If(increment, enuSAFNotifies.SAFNotify_IncProgressBar, enuSAFNotifies.SAFNotify_Status), msg, Nothing) = False Then
                Err.Raise(-7777)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shadows the Visual Basic MsgBox inside this class, so messages go through the callback and
    ''' are dropped when there is none.
    ''' </summary>
    Private Sub MsgBox(ByVal str As String)

        If Not Me._callback Is Nothing Then Me._callback.MsgBox(1001, str)
    End Sub

End Class
