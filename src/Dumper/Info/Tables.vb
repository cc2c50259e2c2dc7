Imports SQLDumperConsole.Dumper.General
Namespace Dumper.Info

''' <summary>
''' Holds a table's ID, Owner and Name plus its Column objects in the order they were added.
''' </summary>
Public Class Table
    Private _identity As Boolean
    Private _checked As Boolean
    Private _name As String
    Private _owner As String
    Private _id As Long
    Private _order As Long

    ''' <summary>
    ''' Only the constructors taking an ID create this list; after the parameterless constructor it
    ''' stays Nothing, and AddColumn or FindColumn then throw NullReferenceException.
    ''' </summary>
    Public Columns As ArrayList


    ''' <summary>
    ''' True when at least one identity column has been added; AddColumn can set it but never clears
    ''' it.
    ''' </summary>
    Public Property isIdentity() As Boolean
        Get
            Return _identity
        End Get
        Set(ByVal Value As Boolean)
            _identity = Value
        End Set
    End Property



    Public Property OrderId() As Long
        Get
            Return _order
        End Get
        Set(ByVal Value As Long)
            _order = Value
        End Set
    End Property

    Public Property ID() As Long
        Get
            Return _id
        End Get
        Set(ByVal Value As Long)
            _id = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins Owner and Name as "Owner.Name" before passing it through Chars.FilterTblName, so both
    ''' should be set first.
    ''' </summary>
    Public ReadOnly Property BigName() As String
        Get
            Return Chars.FilterTblName(Owner & "." & Name, False)
        End Get
    End Property

    Public Property Owner() As String
        Get
            Return _owner
        End Get
        Set(ByVal Value As String)
            _owner = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal Value As Boolean)
            _checked = Value
        End Set
    End Property

    Public Sub New()

    End Sub
    Public Sub New(ByVal ID As Long, ByVal Name As String)
        Me.ID = ID
        Me.Name = Name
        Columns = New ArrayList

    End Sub
    Public Sub New(ByVal ID As Long, ByVal Owner As String, ByVal Name As String)
        Me.ID = ID
        Me.Name = Name
        Me.Owner = Owner
        Columns = New ArrayList
    End Sub
    Public Sub New(ByVal ID As Long, ByVal Owner As String, ByVal Name As String, ByVal OrderID As Long)
        Me.ID = ID
        Me.Name = Name
        Me.Owner = Owner
        Me.OrderId = OrderID
        Columns = New ArrayList
    End Sub

    ''' <summary>
    ''' ORing keeps the table flag set once any identity column is added; the Integer OrderId widens
    ''' to the Column's Long.
    ''' </summary>
    Public Sub AddColumn(ByVal ColumnName As String, ByVal OrderId As Integer, ByVal Type As String, ByVal ConstraintType As String, ByVal isIdentity As Boolean)

        Me.isIdentity = (isIdentity Or Me.isIdentity)
        Columns.Add(New Column(OrderId, ColumnName, Type, ConstraintType, isIdentity))

    End Sub

    ''' <summary>
    ''' Linear scan in insertion order, so with duplicate names the first wins; a miss returns a new
    ''' blank Column rather than Nothing, so callers test its Name instead of the result.
    ''' </summary>
    Public Function FindColumn(ByVal ColumnName As String) As Column

        Dim C As Column
        For i As Integer = 1 To Columns.Count
            C = CType(Columns.Item(i - 1), Column)
            If C.Name = ColumnName Then
                Return C
            End If
        Next
        Return New Column
    End Function


End Class

Public Class TableList


End Class

End Namespace
