' Stands in for the BI server's object-services interface RSOBJS_RFC_INTERFACE (object lists and
' object properties for the open/save dialog).
Namespace com.sap.bi.et.Communication

    Public Class RSOBJS_RFC_INTERFACE

        Public Class BICS_PROV_S_MESSAGE
            Inherits BicsMessage
        End Class

        Public Class BICS_PROV_T_MESSAGE
            Inherits RfcTable(Of BICS_PROV_S_MESSAGE)
        End Class

        Public Class RSOBJS_S_INPUT_PARAMS
            Public OBJ_TYPE, OBJ_KEY, OBJ_VIEW As String
        End Class

        Public Class RSOBJS_S_SEARCH_PARAMS
            Public SEARCH_STRING As String
        End Class

        Public Class RSOBJS_S_SEARCH_ATTR
            Public [ATTRIBUTE], VALUE As String
        End Class

        Public Class RSOBJS_T_SEARCH_ATTR
            Inherits RfcTable(Of RSOBJS_S_SEARCH_ATTR)
        End Class

        Public Class RSOBJS_S_NODES_RFC
            Public OBJ_TYPE, OBJ_KEY, OBJ_NAME, TXTLG, ATTRIBUTE_KEY As String
        End Class

        Public Class RSOBJS_T_NODES_RFC
            Inherits RfcTable(Of RSOBJS_S_NODES_RFC)
        End Class

        Public Class RSOBJS_S_NODE_PROPERTY
            Public OBJ_KEY, [PROPERTY], VALUE As String
        End Class

        Public Class RSOBJS_T_NODE_PROPERTIES
            Inherits RfcTable(Of RSOBJS_S_NODE_PROPERTY)
        End Class

        ''' <summary>
        ''' Fills the tables the caller passes (nothing, and subrc 4, for an unknown type). OBJ_VIEW "PR": the node of OBJ_KEY and its properties
        ''' (every attribute of its file, upper-cased, and its property elements; subrc 4 when missing).
        ''' Otherwise: the stored objects of OBJ_TYPE as nodes (OBJ_NAME = technical name, ATTRIBUTE_KEY =
        ''' InfoProvider), those whose name or text contains SEARCH_STRING (without "*") when one is given.
        ''' </summary>
        Public Sub RSOBJS_GET_NODES(ByVal iParams As RSOBJS_S_INPUT_PARAMS, ByVal iSearch As RSOBJS_S_SEARCH_PARAMS, ByVal iSearchAttributes As RSOBJS_T_SEARCH_ATTR,
                                    ByRef eNodes As RSOBJS_T_NODES_RFC, ByRef eProperties As RSOBJS_T_NODE_PROPERTIES,
                                    ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eSubrc As Integer)
            Repository.Ensure(eNodes).Clear()
            Repository.Ensure(eProperties).Clear()
            Repository.Ensure(eMessages).Clear()
            eSubrc = 0
            If Array.IndexOf(Repository.ObjectTypes, iParams.OBJ_TYPE) < 0 Then
                eSubrc = 4
                Repository.AddMessage(eMessages, "005", "Unknown object type &1", iParams.OBJ_TYPE)
                Return
            End If
            If iParams.OBJ_VIEW = "PR" Then
                Dim lObject As XmlElement = Repository.Load(iParams.OBJ_TYPE, iParams.OBJ_KEY)
                If lObject Is Nothing Then
                    eSubrc = 4
                    Repository.AddMessage(eMessages, "001", iParams.OBJ_TYPE & " &1 does not exist", iParams.OBJ_KEY)
                    Return
                End If
                eNodes.Add(Node(iParams.OBJ_TYPE, iParams.OBJ_KEY, lObject))
                For Each lAttribute As XmlAttribute In lObject.Attributes
                    eProperties.Add(New RSOBJS_S_NODE_PROPERTY With {.OBJ_KEY = iParams.OBJ_KEY, .PROPERTY = lAttribute.Name.ToUpperInvariant(), .VALUE = lAttribute.Value})
                Next
                For Each lProperty As XmlElement In lObject.SelectNodes("property")
                    eProperties.Add(New RSOBJS_S_NODE_PROPERTY With {.OBJ_KEY = iParams.OBJ_KEY, .PROPERTY = lProperty.GetAttribute("name"), .VALUE = lProperty.GetAttribute("value")})
                Next
                Return
            End If
            Dim lSearch As String = If(iSearch Is Nothing OrElse iSearch.SEARCH_STRING Is Nothing, "", iSearch.SEARCH_STRING.Replace("*", "").Trim())
            For Each lId As String In Repository.Ids(iParams.OBJ_TYPE)
                Dim lNode As RSOBJS_S_NODES_RFC = Node(iParams.OBJ_TYPE, lId, Repository.Load(iParams.OBJ_TYPE, lId))
                If lSearch = "" OrElse (lNode.OBJ_NAME & vbLf & lNode.TXTLG).IndexOf(lSearch, StringComparison.OrdinalIgnoreCase) >= 0 Then eNodes.Add(lNode)
            Next
        End Sub

        Private Shared Function Node(ByVal iType As String, ByVal iId As String, ByVal iObject As XmlElement) As RSOBJS_S_NODES_RFC
            Dim lId As String = If(iObject.HasAttribute("id"), iObject.GetAttribute("id"), iId)
            Return New RSOBJS_S_NODES_RFC With {.OBJ_TYPE = iType, .OBJ_KEY = lId, .OBJ_NAME = lId, .TXTLG = iObject.GetAttribute("text"),
                                                .ATTRIBUTE_KEY = iObject.GetAttribute("infoprovider")}
        End Function

    End Class

End Namespace
