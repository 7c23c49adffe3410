' Stands in for the BI server's function group RZX0: query lookup and the documentation launch.
Namespace com.sap.bi.et.Communication

    Public Class RZX0

        Public Class RSZX_IPAR_BDN_LAUNCH
            Public TLOGO, OBJECT_NAME, READ_ONLY As String
        End Class

        Public Class RSZX_IPAR_BDN_LAUNCHTable
            Inherits RfcTable(Of RSZX_IPAR_BDN_LAUNCH)
        End Class

        Public Class RSZX_EPAR_BDN_LAUNCH
        End Class

        Public Class RSZX_EPAR_BDN_LAUNCHTable
            Inherits RfcTable(Of RSZX_EPAR_BDN_LAUNCH)
        End Class

        ''' <summary>
        ''' Looks up a stored query (QU) by id, or by its uid attribute when no id is given. A missing
        ''' query sets eComponentNotFound (subrc stays 0); a found one answers its id, uid, definition
        ''' type (deftp, default REP), InfoProvider and text.
        ''' </summary>
        Public Sub rszxComponentExist(ByVal iCompId As String, ByVal iCompUId As String, ByVal iCheckName As Boolean, ByVal iReturnDefTp As Boolean,
                                      ByVal iReturnTxtLg As Boolean, ByRef eCompId As String, ByRef eCompUId As String, ByRef eComponentNotFound As Boolean,
                                      ByRef eDefTp As String, ByRef eInfoCube As String, ByRef eTxtLg As String, ByRef eSubrc As Integer)
            Dim lId As String = iCompId
            If String.IsNullOrEmpty(lId) Then
                lId = Repository.Ids("QU").Find(Function(ByVal iId As String) Repository.Attr(Repository.Load("QU", iId), "uid") = iCompUId AndAlso iCompUId <> "")
            End If
            Dim lQuery As XmlElement = Repository.Load("QU", lId)
            eSubrc = 0
            eComponentNotFound = lQuery Is Nothing
            If lQuery Is Nothing Then
                eCompId = ""
                eCompUId = ""
                eDefTp = ""
                eInfoCube = ""
                eTxtLg = ""
                Return
            End If
            eCompId = If(lQuery.HasAttribute("id"), lQuery.GetAttribute("id"), lId)
            eCompUId = If(lQuery.HasAttribute("uid"), lQuery.GetAttribute("uid"), eCompId)
            eDefTp = If(lQuery.HasAttribute("deftp"), lQuery.GetAttribute("deftp"), "REP")
            eInfoCube = lQuery.GetAttribute("infoprovider")
            eTxtLg = lQuery.GetAttribute("text")
        End Sub

        Private Shared sLastLaunch As RSZX_IPAR_BDN_LAUNCHTable

        ''' <summary>The rows of the last documentation launch asked for (there is no server GUI to show them).</summary>
        Public Shared ReadOnly Property LastLaunch As RSZX_IPAR_BDN_LAUNCHTable
            Get
                Return sLastLaunch
            End Get
        End Property

        ''' <summary>Launching the documentation needs the server's GUI: records the request, answers subrc 0 and an empty table;
        ''' like every call, it needs a logon.</summary>
        Public Sub rszxBDNLaunch(ByVal iLaunch As RSZX_IPAR_BDN_LAUNCHTable, ByRef eLaunch As RSZX_EPAR_BDN_LAUNCHTable, ByRef eSubrc As Integer)
            If Not CommunicationFactory.Connected Then Throw New CommunicationError("Not logged on to a system")
            sLastLaunch = iLaunch
            eLaunch = New RSZX_EPAR_BDN_LAUNCHTable
            eSubrc = 0
        End Sub

    End Class

End Namespace
