' Wraps one menu item definition as a grid row. The read-only columns are derived from the
' definition on every read, while Value and Status are the only mutable state and raise
' PropertyChanged when they change. Matches and HasValue let callers filter rows and pick out
' those that have something to write or check.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports YaesuCatControl.Radio
Namespace UI
''' <summary>
''' One grid row bound to one menu item. INotifyPropertyChanged so changing the
''' Value/Status from a poll or a write shows up in the grid without a rebind.
''' </summary>
Public Class MenuRow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starts as Nothing, unlike _status, which starts empty; HasValue treats both Nothing and
    ''' empty as no value.
    ''' </summary>
    Private _value As String
    Private _status As String = ""
    Private _definition As MenuItemDefinition

    Public Sub New(definition As MenuItemDefinition)
        _definition = definition
    End Sub

    <Browsable(False)>
    Public ReadOnly Property Definition As MenuItemDefinition
        Get
            Return _definition
        End Get
    End Property

    Public ReadOnly Property Number As String
        Get
            Return Definition.Number
        End Get
    End Property

    Public ReadOnly Property Group As String
        Get
            Return Definition.Group
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Dim tag As String = ""
            ' Access holds one value, so at most one of the read only or skipped tags applies, and
            ' [CAT] is appended after it; a read-only comm setting named X shows as "X  [read
            ' only]  [CAT]".
            If Definition.Access = MenuAccess.ReadOnly Then tag = "  [read only]"
            If Definition.Access = MenuAccess.Skip Then tag = "  [skipped]"
            If Definition.IsCommSetting Then tag &= "  [CAT]"
            Return Definition.Name & tag
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            ' Digits of 1 gives "(1 digit)" and 3 gives "(3 digits)"; zero or negative leaves the
            ' description bare.
            If Definition.Digits > 0 Then
                Return $"{Definition.Description}   ({Definition.Digits} digit{If(Definition.Digits = 1, "", "s")})"
            End If
            Return Definition.Description
        End Get
    End Property

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            ' VB's string = treats Nothing and "" as equal, so setting Value from Nothing to ""
            ' raises no event and keeps Nothing stored.
            If value = _value Then Return
            _value = value
            OnPropertyChanged("Value")
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' Same equality rule as Value: an unchanged status raises no event, so repeated
            ' updates don't redraw the row.
            If value = _status Then Return
            _status = value
            OnPropertyChanged(NameOf(Status))
        End Set
    End Property

    ''' <summary>True when the row carries a value to check or write.</summary>
    Public ReadOnly Property HasValue As Boolean
        Get
            Return String.IsNullOrEmpty(_value) = False
        End Get
    End Property

    ''' <summary>Whether the row matches a simple (case-insensitive) text filter.</summary>
    Public Function Matches(filter As String) As Boolean
        ' A blank or whitespace-only filter matches every row.
        If String.IsNullOrWhiteSpace(filter) Then Return True
        ' Definition.Name is searched rather than Name, so the read only, skipped and CAT tags
        ' can't be matched by a filter; Status is searched, but Value is not.
        Return Has(Number, filter) OrElse Has(Group, filter) OrElse Has(Definition.Name, filter) OrElse
            Has(Definition.Description, filter) OrElse Has(_status, filter)
    End Function

    Private Shared Function Has(text As String, part As String) As Boolean
        ' A field that is Nothing simply fails to match.
        If text Is Nothing Then Return False
        Return text.IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When no name is passed, CallerMemberName supplies it, and inside a property setter that is
    ''' the property's own name.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
End Namespace
