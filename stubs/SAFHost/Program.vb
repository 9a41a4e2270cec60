' Stand-in for the SAF host: loads the plug-in as the host does and imports a file into a
' register of a SQLite SAF database, asking the plug-in's questions on the console.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SAFHost <database> <file> [register] [ENG|EST|RUS]")
            Return 2
        End If
        Dim language = SAFLanguageEnum.SAF_Default
        If args.Length > 3 Then language = [Enum].Parse(Of SAFLanguageEnum)("SAF_" & args(3), True)
        Dim connect As New SAFConnect(args(0))

        Dim plugin As ISAFPluginNET = New DefaultPlugin
        For Each info In plugin.PluginTypes()
            Console.WriteLine($"{info.ClassToReplace} -> {info.ClassName}: {info.SupportedSAFTypes.Count} SAF types, {info.Description(SAFLanguageEnum.SAF_ENG)}")
        Next
        Dim importer = plugin.CreatePlugin("CSVImport", language)
        Console.WriteLine(importer.ImportFileMask)
        If args.Length > 2 Then ParamsValue(importer.Properties, "SAFType") = args(2)
        importer.Callback = New ConsoleCallback
        importer.ImportData(connect, args(1))
        Return 0
    End Function

End Module

''' <summary>The host's callback on the console: questions, status text and messages.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Public Function InputBox(id As Integer, params As ISAFParams, style As SAFMsgBoxStyle) As Boolean Implements ISAFCallback.InputBox
        For Each question In params
            If TypeOf question.Value Is Array Then
                Dim defaultValue = question.Attribute("DefaultValue")
                Console.Write($"{question.Name} [{String.Join(", ", CType(question.Value, Array).Cast(Of Object))}] ({defaultValue}): ")
                Dim answer = Console.ReadLine()
                question.Value = If(String.IsNullOrEmpty(answer), defaultValue, answer)
            End If
        Next
        Return True
    End Function

    Public Function Notify(id As Integer, notifyType As enuSAFNotifies, text As String, value As Object) As Boolean Implements ISAFCallback.Notify
        If Not String.IsNullOrEmpty(text) Then Console.WriteLine(text)
        Return True
    End Function

    Public Sub MsgBox(id As Integer, text As String) Implements ISAFCallback.MsgBox
        Console.WriteLine(text)
    End Sub

End Class
