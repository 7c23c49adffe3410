' Stands in for the BI server's repository and lock table: objects are files in the system folder,
' <system>/<TYPE>/<ID>.xml, and locks are kept in <system>/locks.xml so that every logon sees them.
Namespace com.sap.bi.et.Communication

    ''' <summary>An RFC table: a list of rows of one row type.</summary>
    Public Class RfcTable(Of T As New)
        Inherits List(Of T)

        ''' <summary>Adds a new row and returns it.</summary>
        Public Function AddNew() As T
            Dim lRow As New T
            Add(lRow)
            Return lRow
        End Function
    End Class

    ''' <summary>The fields of a message row (each function group's BICS_PROV_S_MESSAGE).</summary>
    Public Class BicsMessage
        Public MSGTY, MSGID, MSGNO, MSGV1, MSGV2, MSGV3, MSGV4, MESSAGE As String
    End Class

    ''' <summary>Object files, locks and authorizations of the logged-on system folder.</summary>
    Friend Class Repository

        ''' <summary>The object types kept in the system folder.</summary>
        Friend Shared ReadOnly ObjectTypes As String() = {"BTMP", "BITM", "HT", "QU", "VWQV"}

        Private Shared ReadOnly Property Connection As BExSAPConnection
            Get
                If CommunicationFactory.SAPConnection Is Nothing Then Throw New CommunicationError("Not logged on to a system")
                Return CommunicationFactory.SAPConnection
            End Get
        End Property

        Friend Shared ReadOnly Property User As String
            Get
                Return Connection.BWUser
            End Get
        End Property

        Friend Shared Function Folder(ParamArray iParts() As String) As String
            Return Path.Combine(Connection.SystemFolder, Path.Combine(iParts))
        End Function

        ''' <summary>The file of an object; an existing file whose name differs only in case is taken.</summary>
        Private Shared Function FileOf(ByVal iType As String, ByVal iId As String) As String
            Dim lDir As String = Folder(iType)
            If Directory.Exists(lDir) Then
                For Each lFile As String In Directory.GetFiles(lDir, "*.xml")
                    If String.Equals(Path.GetFileNameWithoutExtension(lFile), iId, StringComparison.OrdinalIgnoreCase) Then Return lFile
                Next
            End If
            Return Path.Combine(lDir, iId & ".xml")
        End Function

        Friend Shared Function Exists(ByVal iType As String, ByVal iId As String) As Boolean
            Return Not String.IsNullOrEmpty(iId) AndAlso File.Exists(FileOf(iType, iId))
        End Function

        ''' <summary>The root element of a stored object, or Nothing.</summary>
        Friend Shared Function Load(ByVal iType As String, ByVal iId As String) As XmlElement
            If String.IsNullOrEmpty(iId) Then Return Nothing
            Dim lFile As String = FileOf(iType, iId)
            If Not File.Exists(lFile) Then Return Nothing
            Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
            lDoc.Load(lFile)
            Return lDoc.DocumentElement
        End Function

        ''' <summary>The id the object iId names is stored under (iObject's id attribute, else its file name); upper case for a new one (iObject Nothing).</summary>
        Friend Shared Function StoredId(ByVal iType As String, ByVal iId As String, ByVal iObject As XmlElement) As String
            If iObject Is Nothing Then Return UCase(iId)
            If iObject.HasAttribute("id") Then Return iObject.GetAttribute("id")
            Return Path.GetFileNameWithoutExtension(FileOf(iType, iId))
        End Function

        ''' <summary>Stores the object under its id attribute.</summary>
        Friend Shared Sub Save(ByVal iType As String, ByVal iObject As XmlElement)
            Directory.CreateDirectory(Folder(iType))
            ' Carriage returns are written as character references, so the source comes back unchanged.
            Using lWriter As XmlWriter = XmlWriter.Create(FileOf(iType, iObject.GetAttribute("id")), New XmlWriterSettings With {.Indent = True, .NewLineHandling = NewLineHandling.Entitize})
                iObject.OwnerDocument.Save(lWriter)
            End Using
        End Sub

        Friend Shared Sub Delete(ByVal iType As String, ByVal iId As String)
            File.Delete(FileOf(iType, iId))
        End Sub

        ''' <summary>The ids of the stored objects of a type, sorted.</summary>
        Friend Shared Function Ids(ByVal iType As String) As List(Of String)
            Dim lIds As New List(Of String)
            If Directory.Exists(Folder(iType)) Then
                For Each lFile As String In Directory.GetFiles(Folder(iType), "*.xml")
                    lIds.Add(Path.GetFileNameWithoutExtension(lFile))
                Next
            End If
            lIds.Sort(StringComparer.OrdinalIgnoreCase)
            Return lIds
        End Function

        ''' <summary>The table (or structure) passed in, a new one when Nothing was passed.</summary>
        Friend Shared Function Ensure(Of T As New)(ByRef cTable As T) As T
            If cTable Is Nothing Then cTable = New T
            Return cTable
        End Function

        Friend Shared Function Attr(ByVal iObject As XmlElement, ByVal iName As String) As String
            If iObject Is Nothing Then Return ""
            Return iObject.GetAttribute(iName)
        End Function

        Friend Shared Function Source(ByVal iObject As XmlElement) As String
            Dim lSource As XmlNode = iObject.SelectSingleNode("source")
            Return If(lSource Is Nothing, "", lSource.InnerText)
        End Function

        ''' <summary>The ids of the BTMP templates whose source references the item (webitem="ID").</summary>
        Friend Shared Function TemplatesUsing(ByVal iItemId As String) As List(Of String)
            Dim lUsers As New List(Of String)
            Dim lPattern As New Text.RegularExpressions.Regex("webitem\s*=\s*[""']" & Text.RegularExpressions.Regex.Escape(iItemId) & "[""']", Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each lId As String In Ids("BTMP")
                If lPattern.IsMatch(Source(Load("BTMP", lId))) Then lUsers.Add(lId)
            Next
            Return lUsers
        End Function

        ''' <summary>"X" when the user has the authorization (change or display); default both.</summary>
        Friend Shared Function Auth(ByVal iKind As String) As String
            For Each lAuth As XmlElement In Connection.Settings.SelectNodes("auth")
                If String.Equals(lAuth.GetAttribute("user"), User, StringComparison.OrdinalIgnoreCase) AndAlso lAuth.HasAttribute(iKind) Then
                    Return If(lAuth.GetAttribute(iKind) = "X", "X", "")
                End If
            Next
            Return "X"
        End Function

        ''' <summary>Server time stamp: yyyyMMddHHmmss (UTC) as a number.</summary>
        Friend Shared Function TimeStamp() As Decimal
            Return Decimal.Parse(DateTime.UtcNow.ToString("yyyyMMddHHmmss"))
        End Function

        Friend Shared Sub AddMessage(Of M As {BicsMessage, New})(ByVal iMessages As RfcTable(Of M), ByVal iNumber As String, ByVal iText As String, ByVal iV1 As String)
            If iMessages Is Nothing Then Return
            Dim lRow As M = iMessages.AddNew()
            lRow.MSGTY = "E"
            lRow.MSGID = "WADSTANDIN"
            lRow.MSGNO = iNumber
            lRow.MSGV1 = iV1
            lRow.MSGV2 = ""
            lRow.MSGV3 = ""
            lRow.MSGV4 = ""
            lRow.MESSAGE = iText.Replace("&1", iV1)
        End Sub

#Region "Locks"

        Private Shared Function LockDoc() As XmlDocument
            Dim lDoc As New XmlDocument
            If File.Exists(Folder("locks.xml")) Then lDoc.Load(Folder("locks.xml")) Else lDoc.LoadXml("<locks/>")
            Return lDoc
        End Function

        Private Shared Function Locks(ByVal iDoc As XmlDocument) As List(Of XmlElement)
            Dim lLocks As New List(Of XmlElement)
            For Each lLock As XmlElement In iDoc.DocumentElement.SelectNodes("lock")
                lLocks.Add(lLock)
            Next
            Return lLocks
        End Function

        Private Shared Function Same(ByVal iLock As XmlElement, ByVal iType As String, ByVal iId As String) As Boolean
            Return String.Equals(iLock.GetAttribute("type"), iType, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(iLock.GetAttribute("id"), iId, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Mine(ByVal iLock As XmlElement) As Boolean
            Return String.Equals(iLock.GetAttribute("user"), User, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The other user holding a lock on the object that clashes with iMode (any lock when iMode is E or X), or "".</summary>
        Friend Shared Function OtherHolder(ByVal iType As String, ByVal iId As String, Optional ByVal iMode As String = "X") As String
            Return OtherHolder(LockDoc(), iType, iId, iMode)
        End Function

        Private Shared Function OtherHolder(ByVal iDoc As XmlDocument, ByVal iType As String, ByVal iId As String, ByVal iMode As String) As String
            For Each lLock As XmlElement In Locks(iDoc)
                If Same(lLock, iType, iId) AndAlso Not Mine(lLock) AndAlso (iMode.Trim() <> "S" OrElse lLock.GetAttribute("mode") <> "S") Then
                    Return lLock.GetAttribute("user")
                End If
            Next
            Return ""
        End Function

        ''' <summary>How often the user holds an E lock (E locks of one user are cumulative); 1 for another lock.</summary>
        Private Shared Function Count(ByVal iLock As XmlElement) As Integer
            If iLock.HasAttribute("count") Then Return CInt(iLock.GetAttribute("count"))
            Return 1
        End Function

        ''' <summary>
        ''' Takes the locks (type, id, mode) for the user: all of them, or none when one clashes with
        ''' another user's lock (E and X exclusive, S shared). A blank mode takes no lock; an E lock the
        ''' user holds already counts once more.
        ''' </summary>
        Friend Shared Function Enqueue(ByVal iLocks As IEnumerable(Of String())) As Boolean
            Dim lDoc As XmlDocument = LockDoc()
            Dim lChanged As Boolean = False
            For Each lReq As String() In iLocks
                If Trim(lReq(2)) <> "" AndAlso OtherHolder(lDoc, lReq(0), lReq(1), lReq(2)) <> "" Then Return False
            Next
            For Each lReq As String() In iLocks
                Dim lMode As String = Trim(lReq(2))
                If lMode = "" Then Continue For
                Dim lHeld As XmlElement = Nothing
                For Each lLock As XmlElement In Locks(lDoc)
                    If Same(lLock, lReq(0), lReq(1)) AndAlso Mine(lLock) AndAlso lLock.GetAttribute("mode") = lMode Then lHeld = lLock
                Next
                If lHeld Is Nothing Then
                    lHeld = lDoc.CreateElement("lock")
                    lHeld.SetAttribute("type", lReq(0))
                    lHeld.SetAttribute("id", lReq(1))
                    lHeld.SetAttribute("user", User)
                    lHeld.SetAttribute("mode", lMode)
                    lDoc.DocumentElement.AppendChild(lHeld)
                    lChanged = True
                ElseIf lMode = "E" Then
                    lHeld.SetAttribute("count", CStr(Count(lHeld) + 1))
                    lChanged = True
                End If
            Next
            If lChanged Then lDoc.Save(Folder("locks.xml"))
            Return True
        End Function

        Friend Shared Function Enqueue(ByVal iType As String, ByVal iId As String, ByVal iMode As String) As Boolean
            Return Enqueue({New String() {iType, iId, If(iMode, "")}})
        End Function

        ''' <summary>
        ''' Releases the user's locks on the object in the mode's class (S, or E/X); a blank mode, or
        ''' iAllUsers, releases all of them. A dequeue of E takes back one count of the user's E lock.
        ''' Releasing a lock not held is no error.
        ''' </summary>
        Friend Shared Sub Dequeue(ByVal iType As String, ByVal iId As String, ByVal iMode As String, Optional ByVal iAllUsers As Boolean = False)
            Dim lDoc As XmlDocument = LockDoc()
            Dim lMode As String = Trim(If(iMode, ""))
            For Each lLock As XmlElement In Locks(lDoc)
                If Same(lLock, iType, iId) AndAlso (iAllUsers OrElse Mine(lLock)) AndAlso
                   (lMode = "" OrElse iAllUsers OrElse (lMode = "S") = (lLock.GetAttribute("mode") = "S")) Then
                    If lMode = "E" AndAlso Not iAllUsers AndAlso lLock.GetAttribute("mode") = "E" AndAlso Count(lLock) > 1 Then
                        lLock.SetAttribute("count", CStr(Count(lLock) - 1))
                    Else
                        lDoc.DocumentElement.RemoveChild(lLock)
                    End If
                End If
            Next
            lDoc.Save(Folder("locks.xml"))
        End Sub

#End Region

        ''' <summary>Records that the object is referenced in the role (at the node) in &lt;system&gt;/roles.xml, once.</summary>
        Friend Shared Sub AddRoleRef(ByVal iType As String, ByVal iId As String, ByVal iRole As String, ByVal iNode As String)
            Dim lDoc As New XmlDocument
            If File.Exists(Folder("roles.xml")) Then lDoc.Load(Folder("roles.xml")) Else lDoc.LoadXml("<roles/>")
            Dim lRef As XmlElement = lDoc.CreateElement("ref")
            lRef.SetAttribute("type", iType)
            lRef.SetAttribute("id", iId)
            lRef.SetAttribute("role", Trim(iRole))
            lRef.SetAttribute("node", Trim(If(iNode, "")))
            For Each lOld As XmlElement In lDoc.DocumentElement.SelectNodes("ref")
                If lOld.OuterXml = lRef.OuterXml Then Return
            Next
            lDoc.DocumentElement.AppendChild(lRef)
            lDoc.Save(Folder("roles.xml"))
        End Sub

    End Class

End Namespace
