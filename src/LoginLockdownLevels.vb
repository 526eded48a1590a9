''' <summary>
''' Two integer-backed lockdown levels, Warning at zero and Error at one; Error is bracketed because
''' it is a reserved word.
''' </summary>
Public Enum LoginLockdownLevels As Integer
    Warning = 0
    [Error] = 1
End Enum
