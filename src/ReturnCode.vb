''' <summary>
''' What the module's own operations return (WriteFoodAdjustmentTransaction returns 0 for success).
''' </summary>
Public Enum ReturnCode
    Success = 0
End Enum
