Imports System.Data.SQLite

''' <summary>
''' An SQLite logbook for the tests, open as Common.LogDB, with a DBInfo table, and the documents
''' folders in a new temporary folder. The program's own logbook is Access; Jet's First() aggregate
''' and IsNull(), which the program's SQL uses, are given to SQLite here. The tests that use it
''' share Common, so they run one at a time (collection "Common").
''' </summary>
Public Class TestLogbook
    Implements IDisposable

    <SQLiteFunction(Name:="First", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Private Class JetFirst
        Inherits SQLiteFunction

        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If stepNumber = 1 Then contextData = args(0)
        End Sub

        Public Overrides Function Final(contextData As Object) As Object
            Return contextData
        End Function
    End Class

    <SQLiteFunction(Name:="IsNull", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Private Class JetIsNull
        Inherits SQLiteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            Return IsDBNull(args(0))
        End Function
    End Class

    Shared Sub New()
        SQLiteFunction.RegisterFunction(GetType(JetFirst))
        SQLiteFunction.RegisterFunction(GetType(JetIsNull))
        ' ISNULL is a keyword of SQLite, which calls a function of that name only when it is quoted.
        AddHandler SQLiteConnection.Changed, Sub(sender, e)
                                                 If e.EventType = SQLiteConnectionEventType.NewCommand AndAlso e.Command?.CommandText IsNot Nothing Then
                                                     e.Command.CommandText = e.Command.CommandText.Replace("IsNull(", """IsNull""(")
                                                 End If
                                             End Sub
    End Sub

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "AlrevoTest" & Guid.NewGuid.ToString("N"))
    Private ReadOnly SavedDB As DBConn = Common.LogDB
    Private ReadOnly SavedLogFile As String = Common.LogFile
    Private ReadOnly SavedDocuments As String = Common.AppDocumentsPath

    Public Sub New()
        Common.SetFolders(Folder)
        IO.Directory.CreateDirectory(Common.AppTemplatePath)
        IO.Directory.CreateDirectory(Common.AppFilterPath)
        Common.LogFile = IO.Path.Combine(Folder, "Log.mdb")
        Common.LogDB = New DBConn(DBConn.DBTypes.SQLiteDB) With {.DBFile = IO.Path.Combine(Folder, "Log.db")}
        Common.LogDB.NewDB()
        Assert.True(Common.LogDB.OpenDB())
        Common.LogDB.SQLQuery("CREATE TABLE DBInfo (ID INTEGER PRIMARY KEY, DBVersion TEXT, LastBackup TEXT, Updated TEXT)")
        Common.LogDB.SQLQuery("INSERT INTO DBInfo (DBVersion) VALUES ('6.0.0.0')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.LogDB.CloseDB()
        Common.LogDB = SavedDB
        Common.LogFile = SavedLogFile
        If SavedDocuments IsNot Nothing Then Common.SetFolders(SavedDocuments)
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
