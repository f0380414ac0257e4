' Stand-in for Telerik's commercial UI controls, written for this project (no registry serves them).
Namespace Telerik.WinControls.UI

    Public Enum SizingMode
        None
        RightBottom
        UpDown
        UpDownAndRightBottom
    End Enum

    Public Enum SuggestMode
        StartsWith
        Contains
    End Enum

End Namespace
