' Declares the Vfo and MenuAccess enumerations in the Radio namespace.
Option Strict On

Namespace Radio
Public Enum Vfo
    A
    B
End Enum

Public Enum MenuAccess
    ReadWrite
    ''' <summary>
    ''' Brackets let the reserved word ReadOnly serve as a member name.
    ''' </summary>
    [ReadOnly]
    Skip
End Enum
End Namespace
