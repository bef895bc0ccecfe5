' Stand-in for the host's J2 framework: the extension helpers, date functions, application
' object and import/export routines that the plug-in calls. Not the real library.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace J2

    Public Module StringExtensions
        <Extension()>
        Public Function FormatWith(Format As String, ParamArray Args() As Object) As String
            Return String.Format(Format, Args)
        End Function

        <Extension()>
        Public Function Left(Value As String, Length As Integer) As String
            Return If(Value Is Nothing OrElse Value.Length <= Length, Value, Value.Substring(0, Length))
        End Function

        <Extension()>
        Public Function EnsureEndsWith(Value As String, Suffix As String) As String
            Return If(Value.EndsWith(Suffix), Value, Value & Suffix)
        End Function

        <Extension()>
        Public Function IsNullOrEmpty(Value As String) As Boolean
            Return String.IsNullOrEmpty(Value)
        End Function

        ''' <summary>Windows-style '\' separators become this machine's separator.</summary>
        <Extension()>
        Public Function ToFileInfo(Value As String) As FileInfo
            Return New FileInfo(LocalPath(Value))
        End Function

        Friend Function LocalPath(Value As String) As String
            Return Value.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Module

    Public Module Extensions
        <Extension()>
        Public Function NumRound(Value As Decimal, Decimals As Integer) As Decimal
            Return Math.Round(Value, Decimals, MidpointRounding.AwayFromZero)
        End Function

        <Extension()>
        Public Function NameOnly(oFileInfo As FileInfo) As String
            Return Path.GetFileNameWithoutExtension(oFileInfo.Name)
        End Function

        <Extension()>
        Public Function CombineFile(oDirectory As DirectoryInfo, FileName As String) As FileInfo
            Return New FileInfo(Path.Combine(oDirectory.FullName, LocalPath(FileName)))
        End Function

        <Extension()>
        Public Function CombineDirectory(oDirectory As DirectoryInfo, DirectoryName As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(oDirectory.FullName, LocalPath(DirectoryName)))
        End Function

        ''' <summary>A sub folder named after the current time that does not exist yet.</summary>
        <Extension()>
        Public Function GetUniqueSubDir(oDirectory As DirectoryInfo) As DirectoryInfo
            Dim BaseName As String = Date.Now.ToString("yyyyMMdd_HHmmss")
            Dim oSubDir As New DirectoryInfo(Path.Combine(oDirectory.FullName, BaseName))
            Dim Counter As Integer = 1
            While oSubDir.Exists
                oSubDir = New DirectoryInfo(Path.Combine(oDirectory.FullName, BaseName & "_" & Counter))
                Counter += 1
            End While
            Return oSubDir
        End Function

        Public Sub MakeSureDirectoryExists(oDirectory As DirectoryInfo)
            If Not Directory.Exists(oDirectory.FullName) Then oDirectory.Create()
        End Sub

        <Extension()>
        Public Function ReadToEnd(oStream As FileStream) As String
            Return New StreamReader(oStream).ReadToEnd
        End Function

        <Extension()>
        Public Function ImageToBase64String(oImage As Image, Format As Imaging.ImageFormat) As String
            Using oMemory As New MemoryStream
                oImage.Save(oMemory, Format)
                Return Convert.ToBase64String(oMemory.ToArray)
            End Using
        End Function

        <Extension()>
        Public Function GetFullErrorMessage(oException As Exception, IncludeStackTrace As Boolean) As String
            Dim Message As String = ""
            Dim oCurrent As Exception = oException
            While oCurrent IsNot Nothing
                Message &= oCurrent.Message & Environment.NewLine
                If IncludeStackTrace Then Message &= oCurrent.StackTrace & Environment.NewLine
                oCurrent = oCurrent.InnerException
            End While
            Return Message
        End Function

        <Extension()>
        Public Function LastWriteTime(oAssembly As Assembly) As Date
            Return File.GetLastWriteTime(oAssembly.Location)
        End Function

        <Extension()>
        Public Function AssemblyVersion(oAssembly As Assembly) As Version
            Return oAssembly.GetName.Version
        End Function
    End Module

    Public Module mod_DateTime
        Public Function myGetDate() As Date
            Return Date.Today
        End Function

        Public Function myGetDateTime() As Date
            Return Date.Now
        End Function
    End Module

    Public Module modApp
        Public ReadOnly oApp As New clsApp

        Public Function DebugMode() As Boolean
            Return Debugger.IsAttached
        End Function
    End Module

    Public Class clsApp
        Public ReadOnly Property AppName As String = "Host"
        Public ReadOnly Property UserInfo As New clsUserInfo
        Public ReadOnly Property AppSettings As New clsAppSettings
        Public ReadOnly Property AppFilesAndFolders As New clsAppFilesAndFoldersNoApp
    End Class

    Public Class clsUserInfo
        Public ReadOnly Property IsDealer As Boolean = False
    End Class

    Public Class clsAppSettings
        Public ReadOnly Property General As New clsGeneralSettings
    End Class

    Public Class clsGeneralSettings
        Public Property MaxDegreeOfParallelism As Integer = Environment.ProcessorCount
    End Class

    Public Class clsAppFilesAndFoldersNoApp
        Public Enum enumAppFolder
            CreatedFiles
        End Enum

        ''' <summary>The folder of that name under the working directory.</summary>
        Public Function Folder(AppFolder As enumAppFolder, SubFolder As String) As DirectoryInfo
            Dim oFolder As New DirectoryInfo(Path.Combine(Environment.CurrentDirectory, AppFolder.ToString, If(SubFolder, "")))
            MakeSureDirectoryExists(oFolder)
            Return oFolder
        End Function
    End Class

    Public Class J2ImportExport
        ''' <summary>Delimited text into a table of strings, the first line naming the columns when asked.</summary>
        Public Shared Function ImportFlatFile(oStream As StreamReader, FieldType As FileIO.FieldType, Delimiters() As String, FirstLineHasColumnNames As Boolean) As DataTable
            Dim oTable As New DataTable
            Using oParser As New FileIO.TextFieldParser(oStream)
                oParser.TextFieldType = FieldType
                oParser.Delimiters = Delimiters
                Dim IsFirstLine As Boolean = True
                While Not oParser.EndOfData
                    Dim Fields() As String = oParser.ReadFields
                    If IsFirstLine AndAlso FirstLineHasColumnNames Then
                        For Each Field As String In Fields
                            oTable.Columns.Add(Field.Trim)
                        Next
                    Else
                        While oTable.Columns.Count < Fields.Length
                            oTable.Columns.Add()
                        End While
                        oTable.Rows.Add(Fields)
                    End If
                    IsFirstLine = False
                End While
            End Using
            Return oTable
        End Function

        ''' <summary>Every row of the first sheet, columns by position.</summary>
        Public Shared Function ImportXLSX(oStream As StreamReader) As DataTable
            Return MiniExcelLibs.MiniExcel.QueryAsDataTable(oStream.BaseStream, useHeaderRow:=False)
        End Function
    End Class

End Namespace

Namespace J2.J2EventArg
    Public Class ReturnObjectEventArgs
        Inherits ComponentModel.CancelEventArgs

        Public Sub New(ReturnObject As Object)
            Me.ReturnObject = ReturnObject
        End Sub

        ''' <summary>Holds the request on the way in and the handler's answer on the way out.</summary>
        Public Property ReturnObject As Object
    End Class

    Public Delegate Sub ReturnObjectEventHandler(sender As Object, e As ReturnObjectEventArgs)
End Namespace

Namespace J2.J2Errors
    Public Class myAppException
        Inherits Exception

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Module modErrors
        Public Sub LogError(oException As Exception, ByRef oEventLog As EventLog, EventID As Integer)
            Trace.WriteLine(oException.GetFullErrorMessage(True), "Error")
        End Sub
    End Module
End Namespace

Namespace J2.J2Logs
    ''' <summary>Trace.WriteLine(CounterName, "IncrementCounter") adds 1 to that counter.</summary>
    Public Class myTraceListenerCounterIncrement
        Inherits TraceListener

        Public ReadOnly Property Counters As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Decimal)

        Public Overrides Sub WriteLine(message As String, category As String)
            If category = "IncrementCounter" Then Counters.AddOrUpdate(message, 1D, Function(Key, Value) Value + 1D)
        End Sub

        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
        End Sub
    End Class
End Namespace
