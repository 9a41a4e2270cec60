' Keeps a table of UI texts, with one row per SAFStrings id and one column per language value.
' LoadSAFStrings fills the table once through Map_Str. SStr reads it, choosing the column from the
' shared gSAFLanguage, falling back to English, and replacing each "%s" with the next argument.
Option Compare Text
Option Explicit
Friend Module UIStrings
    ''' <summary>
    ''' First and Last only mark the bounds. SStr returns "" for them, so new ids must be placed
    ''' between them and Last renumbered.
    ''' </summary>
    Public Enum SAFStrings
        First = 0
        ImportOK = 1
        ImportErrorFormat = 2
        ImportError = 3
        ImportCSVFileMask = 4
        AskImport = 5
        Register = 6
        Delimiter = 7
        OverwriteExisting = 8
        TableLine = 9
        TableImport = 10
        LinkImport = 11
        Yes = 12
        No = 13
        MissingField = 14
        ErrCodeFieldMissing = 15
        ErrIncorrectFieldCount = 16
        ErrInvalidLink = 17
        ErrDataError = 18
        ErrIncorrectImportFile = 19
        ErrImportCanceled = 20
        Last = 21
    End Enum
    Public gSAFLanguage As Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
    Private _strArray(,) As String
' Load language specific strings to the array
Sub LoadSAFStrings()
    ' The language columns run from 0 to 5. The ENG, EST and RUS enum values used by Map_Str and
    ' SStr must fall within that range, or indexing throws.
    ReDim _strArray(0 To SAFStrings.Last, 0 To 5)
    ' The third text is empty, so Map_Str copies the English text into the RUS column.
    Call Map_Str(SAFStrings.ImportOK, "TXT data imported successfully", "TXT andmete import lõppes edukalt", "")
    Call Map_Str(SAFStrings.ImportErrorFormat, "Errors occured, check '%s'", "Vead andmete impordil, kontrolli '%s'")
    Call Map_Str(SAFStrings.ImportError, "Errors occured: '%s'", "Vead andmete impordil: '%s'")
    Call Map_Str(SAFStrings.ImportCSVFileMask, "TXT (CSV) import (*.txt; *.csv)|*.txt; *.csv", "TXT (CSV) import (*.txt; *.csv)|*.txt; *.csv")
    Call Map_Str(SAFStrings.AskImport, "Import '%s' data?", "Kas importida '%s' andmed?")
    Call Map_Str(SAFStrings.Register, "Register", "Register")
    Call Map_Str(SAFStrings.Delimiter, "Field delimiter", "Välja eraldaja")
    Call Map_Str(SAFStrings.OverwriteExisting, "Overwrite existing", "Asenda olemasolevad")
    Call Map_Str(SAFStrings.TableLine, "Importing records (%s)", "Ridade import (%s)")
    Call Map_Str(SAFStrings.TableImport, "Importing table data", "Andmete import")
    Call Map_Str(SAFStrings.LinkImport, "Importing link - %s", "Seose import - %s")
    Call Map_Str(SAFStrings.Yes, "Yes", "Jah")
    Call Map_Str(SAFStrings.No, "No", "Ei")
    Call Map_Str(SAFStrings.MissingField, "Missing field - ", "Puudub väli - ")
    Call Map_Str(SAFStrings.ErrCodeFieldMissing, "CODE field is missing", "Puudub väli KOOD")
    Call Map_Str(SAFStrings.ErrIncorrectFieldCount, "Incorrect field count on line %s", "Vale väljade arv real %s")
    Call Map_Str(SAFStrings.ErrInvalidLink, "Missing codes in link %s", "Puuduvad seose %s koodid")
    Call Map_Str(SAFStrings.ErrDataError, "Data import error: ", "Viga andmete impordil: ")
    Call Map_Str(SAFStrings.ErrIncorrectImportFile, "Incorrect import file", "Vale impordi fail")
    Call Map_Str(SAFStrings.ErrImportCanceled, "Data import canceled", "Andmete import katkestati")
End Sub
''' <summary>
''' Splits the text on "%s" and interleaves the pieces with params. For example, ImportErrorFormat
''' with "log.txt" splits into "Errors occured, check '" and "'", giving "Errors occured, check
''' 'log.txt'". Extra params are appended at the end. When there are too few params, the unused "%s"
''' markers are simply dropped.
''' </summary>
Public Function SStr(ByVal id As SAFStrings, ByVal ParamArray params() As Object) As String
    Dim textPieces() As String
    Dim lastIndex As Integer, i As Integer

    SStr = ""
    ' The comparison is strict, so the First and Last markers themselves are rejected.
    If id > SAFStrings.First And id < SAFStrings.Last Then
        If (gSAFLanguage >= Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_ENG) And (gSAFLanguage <= Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_RUS) Then
            SStr = _strArray(CInt(id), gSAFLanguage)
        End If
        ' An empty language cell, or a language outside the ENG to RUS range, falls back to the
        ' English column.
        If Len(SStr) = 0 Then SStr = _strArray(CInt(id), Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_ENG)
        ' With no arguments the ParamArray is empty and UBound returns -1. In that case any
        ' literal "%s" is left in the text.
        If UBound(params) >= 0 Then
            textPieces = Split(SStr, "%s")
            SStr = ""
            lastIndex = UBound(params)
            If UBound(textPieces) > lastIndex Then lastIndex = UBound(textPieces)
            For i = 0 To lastIndex
                If i <= UBound(textPieces) Then SStr = SStr & textPieces(i)
                If i <= UBound(params) Then SStr = SStr & Convert.ToString(params(i))
            Next i
        End If
    Else
        SStr = ""
    End If
End Function
''' <summary>
''' The parameters are ByRef but are only read. Empty EST or RUS text copies the English text, so
''' every mapped row has text in all three columns.
''' </summary>
Private Sub Map_Str(ByRef sID As SAFStrings, ByRef eng As String, ByRef est As String, Optional ByRef rus As String = "")
        _strArray(CInt(sID), Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_ENG) = eng
        _strArray(CInt(sID), Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_EST) = If(Len(est) > 0, est, eng)
        _strArray(CInt(sID), Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_RUS) = If(Len(rus) > 0, rus, eng)

End Sub
End Module
