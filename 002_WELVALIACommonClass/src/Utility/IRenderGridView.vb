' Lets a grid-rendering class expose one read-write flag, IsVerifyRender.
Namespace Utility
    Public Interface IRenderGridView
        '表示有直行比較顏色
        Property IsVerifyRender() As Boolean
    End Interface
End Namespace
