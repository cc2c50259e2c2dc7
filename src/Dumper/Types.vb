' Declares enumerations nested in Types for data provider, authentication method, SQL value kind,
' text encoding and column constraint, each numbered explicitly from zero.
Namespace Dumper
	Public Class Types

		Public Enum Providers
			SQLClient = 0
			OLEDB = 1
			ODBC = 2
		End Enum

		Public Enum AuthenticationMethod
			SQLServer = 0
			Windows = 1
		End Enum

		Public Enum SQL
			sqlInt = 0
			sqlString = 1
			sqlStringUnicode = 2
			sqlDateTime = 3
			sqlBinary = 4
			sqlBoolean = 5
			sqlGUID = 6
		End Enum

		Public Enum EncodingTypes
			ANSIDefault = 0
			Unicode = 1
			UTFEight = 2
			ASCII = 3
			Other = 4
		End Enum

		Public Enum COLUMN_CONSTRAINT_TYPE
			PRIMARY_KEY = 0
			FOREIGN_KEY = 1
			CHECK = 2
			UNIQUE = 3
			''' <summary>
			''' NONE is 4, not zero, so an unassigned field of this enum reads as PRIMARY_KEY.
			''' </summary>
			NONE = 4
		End Enum
	End Class
End Namespace
