Option Strict Off
Option Explicit On 
''' <summary>
''' This is a value type, so assigning it copies every field.
''' </summary>
Friend Structure OptionList
    Dim IconId As Short
    Dim Text As String
    Dim REQUESTED_TREE As Short ' Handle to REQUESTED_TREE HideTree - coming from chooseListBoxes in Visual Basic
    Dim GUID_COLINDEX As Short
    Dim PRESELECTED As String ' hlp_key for preselection
    Dim SUBTREE_FILTER As String
End Structure
