' Stands in for the report server's ESSa component (security: users, sessions, departments,
' the security manager). It is not the real component: it keeps its data in the XML store that
' Store below reads and writes (one file per database in the folder ES_DATA_DIR names).
Imports System.IO

Namespace ESSa

    ''' <summary>
    ''' The XML store: one file per database, &lt;DBName&gt;.xml, in the folder that the environment
    ''' variable ES_DATA_DIR names (the current folder's "data" when it is not set). The server's
    ''' own file, server.xml, holds sessions and service registrations.
    ''' </summary>
    Public Module Store
        Private ReadOnly mLock As New Object

        Public Function Folder() As String
            Dim s As String = Environment.GetEnvironmentVariable("ES_DATA_DIR")
            If s Is Nothing OrElse s = "" Then s = Path.Combine(Environment.CurrentDirectory, "data")
            Return s
        End Function

        Public Function FileOf(ByVal db As String) As String
            If db = "" Then db = "server"
            Return Path.Combine(Folder(), db & ".xml")
        End Function

        Public Function IsThisMachine(ByVal server As String) As Boolean
            If server Is Nothing Then Return False
            Select Case server.Trim().ToLower()
                Case "localhost", "127.0.0.1", ".", "(local)", Environment.MachineName.ToLower()
                    Return True
            End Select
            Return False
        End Function

        Public Function Load(ByVal db As String) As XmlDocument
            SyncLock mLock
                Dim doc As New XmlDocument
                doc.Load(FileOf(db))
                Return doc
            End SyncLock
        End Function

        Public Sub Save(ByVal db As String, ByVal doc As XmlDocument)
            SyncLock mLock
                Dim tmp As String = FileOf(db) & ".tmp"
                doc.Save(tmp)
                If File.Exists(FileOf(db)) Then File.Delete(FileOf(db))
                File.Move(tmp, FileOf(db))
            End SyncLock
        End Sub

        ''' <summary>Next free id for the elements an XPath selects: one more than the largest @id.</summary>
        Public Function NextId(ByVal doc As XmlDocument, ByVal xpath As String) As Integer
            Dim n As Integer = 0
            For Each e As XmlElement In doc.SelectNodes(xpath)
                If Val(e.GetAttribute("id")) > n Then n = CInt(Val(e.GetAttribute("id")))
            Next
            Return n + 1
        End Function

        ''' <summary>Appends one operation-log entry: time, operator, description and template.</summary>
        Public Sub AddLog(ByVal doc As XmlDocument, ByVal userId As String, ByVal desc As String, ByVal rtId As String)
            Dim e As XmlElement = doc.CreateElement("entry")
            e.SetAttribute("id", NextId(doc, "/db/log/entry"))
            e.SetAttribute("time", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            e.SetAttribute("userId", userId)
            e.SetAttribute("desc", desc)
            e.SetAttribute("rtId", rtId)
            doc.SelectSingleNode("/db/log").AppendChild(e)
        End Sub
    End Module

    ''' <summary>
    ''' What every component object shares: Connect to a server and database, and the error of the
    ''' last call as ErrNumber (vbObjectError + code, as COM errors come) and ErrDescription.
    ''' </summary>
    Public MustInherit Class StoreClient
        Protected mServer As String = ""
        Protected mDb As String = ""
        Private mErrNumber As Integer
        Private mErrDescription As String = ""

        Public ReadOnly Property ErrNumber() As Integer
            Get
                Return mErrNumber
            End Get
        End Property

        Public ReadOnly Property ErrDescription() As String
            Get
                Return mErrDescription
            End Get
        End Property

        ''' <summary>Records an error and returns False, so that callers can Return Fail(...).</summary>
        Protected Function Fail(ByVal code As Integer, ByVal desc As String) As Boolean
            mErrNumber = vbObjectError + code
            mErrDescription = desc
            Return False
        End Function

        Protected Sub ClearErr()
            mErrNumber = 0
            mErrDescription = ""
        End Sub

        Public Function Connect(ByVal server As String, ByVal db As String) As Boolean
            ClearErr()
            If Not IsThisMachine(server) Then Return Fail(1, "Server '" & server & "' is not reachable: the stand-in serves only this machine.")
            If Not File.Exists(FileOf(db)) Then Return Fail(2, "Database '" & db & "' does not exist in " & Folder() & ".")
            mServer = server
            mDb = db
            Return True
        End Function

        ''' <summary>The connected database, or Nothing with the error set when Connect was not called.</summary>
        Protected Function Db() As XmlDocument
            If mServer = "" Then
                Fail(3, "Not connected.")
                Return Nothing
            End If
            Return Load(mDb)
        End Function

        Protected Sub Commit(ByVal doc As XmlDocument)
            Save(mDb, doc)
        End Sub
    End Class

    ''' <summary>A 1-based collection, as the component's collections are: Item(1) to Item(Count).</summary>
    Public Class ItemList(Of T)
        Inherits StoreClient
        Implements IEnumerable
        Protected mItems As New List(Of T)

        Public Function Count() As Integer
            Return mItems.Count
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return mItems(index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class Department
        Public Id As Integer
        Public Name As String
    End Class

    Public Class Departments
        Inherits ItemList(Of Department)

        Public Function GetAll() As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            mItems.Clear()
            For Each e As XmlElement In doc.SelectNodes("/db/depts/dept")
                Dim d As New Department
                d.Id = CInt(e.GetAttribute("id"))
                d.Name = e.GetAttribute("name")
                mItems.Add(d)
            Next
            Return True
        End Function
    End Class

    Public Class User
        Inherits StoreClient
        Public Id As String
        Public Name As String
        Public DeptName As String

        ''' <summary>by 1 (esById) looks the user up by id, 2 (esByName) by name.</summary>
        Public Function GetOne(ByVal by As Integer, ByVal key As Object) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim attr As String = If(by = 2, "name", "id")
            For Each e As XmlElement In doc.SelectNodes("/db/users/user")
                If String.Compare(e.GetAttribute(attr), CStr(key), True) = 0 Then
                    Id = e.GetAttribute("id")
                    Name = e.GetAttribute("name")
                    Dim d As XmlElement = doc.SelectSingleNode("/db/depts/dept[@id='" & e.GetAttribute("deptId") & "']")
                    DeptName = If(d Is Nothing, "", d.GetAttribute("name"))
                    Return True
                End If
            Next
            Return Fail(10, "User '" & CStr(key) & "' does not exist.")
        End Function

        ''' <summary>Checks the old password of the user GetOne found and stores the new one.</summary>
        Public Function chgPwd(ByVal oldPwd As String, ByVal newPwd As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim e As XmlElement = doc.SelectSingleNode("/db/users/user[@id='" & Id & "']")
            If e Is Nothing Then Return Fail(10, "User '" & Id & "' does not exist.")
            If e.GetAttribute("password") <> oldPwd Then Return Fail(11, "The old password is wrong.")
            e.SetAttribute("password", newPwd)
            Commit(doc)
            Return True
        End Function
    End Class

    Public Class Sessions
        Inherits StoreClient

        ''' <summary>
        ''' Signs a user in to a database: checks the name and password there and opens a session on
        ''' the server. Returns the session's connection id, or "" with the error set.
        ''' </summary>
        Public Function Open(ByVal dbName As String, ByVal userName As String, ByVal password As String) As String
            Dim users As XmlDocument
            If Not File.Exists(FileOf(dbName)) Then Fail(2, "Database '" & dbName & "' does not exist.") : Return ""
            users = Load(dbName)
            Dim u As XmlElement = users.SelectSingleNode("/db/users/user[@name='" & Replace(userName, "'", "") & "']")
            If u Is Nothing OrElse u.GetAttribute("password") <> password Then Fail(12, "Wrong user name or password.") : Return ""
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim s As XmlElement = doc.CreateElement("session")
            Dim connId As String = Guid.NewGuid().ToString("N")
            s.SetAttribute("connId", connId)
            s.SetAttribute("db", dbName)
            s.SetAttribute("userId", u.GetAttribute("id"))
            s.SetAttribute("start", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            doc.SelectSingleNode("/server/sessions").AppendChild(s)
            Commit(doc)
            Return connId
        End Function

        ''' <summary>Ends the session of that connection id.</summary>
        Public Function Terminate(ByVal connId As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim s As XmlNode = doc.SelectSingleNode("/server/sessions/session[@connId='" & Replace(connId, "'", "") & "']")
            If s Is Nothing Then Return Fail(13, "No session " & connId & ".")
            s.ParentNode.RemoveChild(s)
            Commit(doc)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The security manager: checks a server and keeps the registration of a service there, in
    ''' server.xml. The server's clock is this machine's plus the minutes in /server/@clockShift.
    ''' </summary>
    Public Class SecMgr
        Inherits StoreClient

        Private Function Server(ByVal name As String) As XmlDocument
            ClearErr()
            If Not Connect(name, "") Then Return Nothing
            Return Db()
        End Function

        ''' <summary>Checks the server and gives its clock's difference from this machine's, in minutes.</summary>
        Public Function svrState(ByVal serverName As String, ByVal flag As Boolean, ByRef shift As Long) As Boolean
            Dim doc As XmlDocument = Server(serverName)
            If doc Is Nothing Then Return False
            shift = CLng(Val(doc.DocumentElement.GetAttribute("clockShift")))
            Return True
        End Function

        ''' <summary>
        ''' action 1 records or renews this machine's registration at the server's time (this
        ''' machine's plus shift minutes); action 2 removes it.
        ''' </summary>
        Public Function f1(ByVal serverName As String, ByVal action As Integer, ByVal shift As Long) As Boolean
            Dim doc As XmlDocument = Server(serverName)
            If doc Is Nothing Then Return False
            Dim regs As XmlNode = doc.SelectSingleNode("/server/registrations")
            Dim r As XmlElement = regs.SelectSingleNode("registration[@host='" & Environment.MachineName & "']")
            If action = 2 Then
                If r Is Nothing Then Return Fail(20, "No registration of " & Environment.MachineName & ".")
                regs.RemoveChild(r)
            Else
                If r Is Nothing Then
                    r = doc.CreateElement("registration")
                    r.SetAttribute("host", Environment.MachineName)
                    r.SetAttribute("registered", Now.AddMinutes(shift).ToString("yyyy-MM-dd HH:mm:ss"))
                    regs.AppendChild(r)
                End If
                r.SetAttribute("renewed", Now.AddMinutes(shift).ToString("yyyy-MM-dd HH:mm:ss"))
                r.SetAttribute("shift", shift)
            End If
            Commit(doc)
            Return True
        End Function
    End Class

End Namespace
