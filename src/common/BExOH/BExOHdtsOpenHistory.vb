Namespace Global.com.sap.bi.et.common.BExOH

    ''' <summary>Typed data set of the open history: one table, dtaBExOH (TECHNAME, OBJTYPE, DESCRIPTION).</summary>
    Public Class BExOHdtsOpenHistory
        Inherits System.Data.DataSet

        ''' <summary>
        ''' The table is named dtaBExOH and stores OBJTYPE as Long, not as the enum.
        ''' </summary>
        Public Class dtaBExOHDataTable
            Inherits System.Data.DataTable

            Public Sub New()
                MyBase.New("dtaBExOH")
                Columns.Add("TECHNAME", GetType(String))
                Columns.Add("OBJTYPE", GetType(Long))
                Columns.Add("DESCRIPTION", GetType(String))
            End Sub

            ''' <summary>
            ''' NewRow goes through NewRowFromBuilder, so this cast holds. The row belongs to no
            ''' table until AdddtaBExOHRow adds it.
            ''' </summary>
            Public Function NewdtaBExOHRow() As dtaBExOHRow
                Return CType(NewRow(), dtaBExOHRow)
            End Function

            Public Sub AdddtaBExOHRow(ByVal iRow As dtaBExOHRow)
                Rows.Add(iRow)
            End Sub

            ''' <summary>
            ''' Together with GetRowType, this makes DataTable create dtaBExOHRow objects rather
            ''' than plain DataRows.
            ''' </summary>
            Protected Overrides Function NewRowFromBuilder(ByVal iBuilder As System.Data.DataRowBuilder) As System.Data.DataRow
                Return New dtaBExOHRow(iBuilder)
            End Function

            Protected Overrides Function GetRowType() As Type
                Return GetType(dtaBExOHRow)
            End Function
        End Class

        Public Class dtaBExOHRow
            Inherits System.Data.DataRow

            Friend Sub New(ByVal iBuilder As System.Data.DataRowBuilder)
                MyBase.New(iBuilder)
            End Sub

            Public Property TECHNAME() As String
                Get
                    ' TryCast returns Nothing for a DBNull cell instead of throwing.
                    Return TryCast(Me("TECHNAME"), String)
                End Get
                Set(ByVal value As String)
                    Me("TECHNAME") = value
                End Set
            End Property

            Public Property OBJTYPE() As Long
                Get
                    ' CLng throws on DBNull, so OBJTYPE must be set before it is read.
                    Return CLng(Me("OBJTYPE"))
                End Get
                Set(ByVal value As Long)
                    Me("OBJTYPE") = value
                End Set
            End Property

            Public Property DESCRIPTION() As String
                Get
                    Return TryCast(Me("DESCRIPTION"), String)
                End Get
                Set(ByVal value As String)
                    Me("DESCRIPTION") = value
                End Set
            End Property
        End Class

    End Class

End Namespace
