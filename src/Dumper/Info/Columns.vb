Imports SQLDumperConsole.Dumper.Types
Namespace Dumper.Info
''' <summary>
''' Describes one database column; the parameterized constructor turns type and constraint names
''' from text into the SQL and COLUMN_CONSTRAINT_TYPE values stored here.
''' </summary>
Public Class Column
    Private _identity As Boolean
    Private _checked As Boolean
    Private _name As String
    Private _order As Long
    Private _constraint_type As COLUMN_CONSTRAINT_TYPE
    Private _type As SQL

    Public Columns As Hashtable

    Public Property isIdentity() As Boolean
        Get
            Return _identity
        End Get
        Set(ByVal Value As Boolean)
            _identity = Value
        End Set
    End Property

    Public Property ConstraintType() As COLUMN_CONSTRAINT_TYPE
        Get
            Return _constraint_type
        End Get
        Set(ByVal Value As COLUMN_CONSTRAINT_TYPE)
            _constraint_type = Value
        End Set
    End Property

    Public Property Type() As SQL
        Get
            Return _type
        End Get
        Set(ByVal Value As SQL)
            _type = Value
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

    ''' <summary>
    ''' New columns start Checked; type and constraint strings must match the names listed in the
    ''' converters below, and anything else falls to their defaults.
    ''' </summary>
    Public Sub New(ByVal OrderID As Long, ByVal Name As String, ByVal Type As String, ByVal ConstraintType As String, ByVal isIdentity As Boolean)
        Me.Name = Name
        Me.OrderId = OrderID
        Me.Checked = True
        Me.Type = ConvertType(Type)
        Me.ConstraintType = ConvertConstraintType(ConstraintType)
        Me.isIdentity = isIdentity

    End Sub

    ''' <summary>
    ''' Leaves Name as Nothing and Checked False; Table.FindColumn returns such an empty column when
    ''' no name matches.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Any text not listed gives NONE, so a column without a constraint needs no special value.
    ''' </summary>
    Private Function ConvertConstraintType(ByVal ConstraintType As String) As COLUMN_CONSTRAINT_TYPE
        Select Case ConstraintType
            Case "PRIMARY KEY"
                Return COLUMN_CONSTRAINT_TYPE.PRIMARY_KEY
            Case "FOREIGN KEY"
                Return COLUMN_CONSTRAINT_TYPE.FOREIGN_KEY
            Case "UNIQUE"
                Return COLUMN_CONSTRAINT_TYPE.UNIQUE
            Case "CHECK"
                Return COLUMN_CONSTRAINT_TYPE.CHECK
            Case Else
                Return COLUMN_CONSTRAINT_TYPE.NONE
        End Select
    End Function

    ''' <summary>
    ''' Groups SQL Server type names into coarse categories: every numeric type, including decimal,
    ''' float and money, maps to sqlInt, and names not listed, such as "xml" or "date", fall back to
    ''' sqlString.
    ''' </summary>
    Private Function ConvertType(ByVal Type As String) As SQL
        Select Case Type
            'Numeric
            Case "int", "bigint", "tinyint", "smallint", "decimal", "float", "money", "smallmoney", "numeric", "real"
                Return SQL.sqlInt
                'String
            Case "varchar", "char", "text"
                Return SQL.sqlString
            Case "nchar", "nvarchar", "ntext"
                Return SQL.sqlStringUnicode
                'boolean
            Case "bit"
                Return SQL.sqlBoolean
                'Binary Data Types
            Case "binary", "image", "varbinary", "timestamp"
                Return SQL.sqlBinary
                'DateTime
            Case "datetime", "smalldatetime"
                Return SQL.sqlDateTime
            Case "uniqueidentifier"
                Return SQL.sqlGUID
            Case Else
                Return SQL.sqlString
        End Select
    End Function
End Class

Public Class ColumnList

End Class
End Namespace
