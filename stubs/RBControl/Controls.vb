' Stand-in for the RBControl framework: its controls and ribbon buttons, as plain WPF controls.
Imports System.Windows.Controls

Public Class RBCDataGrid
    Inherits DataGrid
End Class

Public Class UCDatePicker
    Inherits DatePicker
End Class

''' <summary>Both button type enums share their numbers, so findKeyType serves either.</summary>
Public Enum ButtonTypeDranolor
    None
    btnSave
    btnCancel
    btnDelete
    btnOverviewNextObject
    btnOverviewLastObject
    btnOverviewNewObject
End Enum

Public Enum ButtonTypeWiwamed
    None
    Save
    Cancel
    Delete
    [Next]
    Prior
    Edit
End Enum

Public Class RibbonButtonDranoLor
    Inherits Button
    Public Property RibbonButtonType As ButtonTypeDranolor
End Class

Public Class RibbonButtonWiWaMed
    Inherits Button
    Public Property RibbonButtonType As ButtonTypeWiwamed
End Class
