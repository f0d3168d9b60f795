Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.MstUser, one row per operator. Roles are held apart in dbo.MapRole.
''' </summary>
<Table(Name:="dbo.MstUser")> _
Public Class MstUser

	''' <summary>
	''' Each field is named as the Storage of its column, so LINQ to SQL writes it directly when
	''' loading a row; the setters run only when other code assigns a property.
	''' </summary>
	Private _OPERATOR_ID As String

	Private _OPERATOR_NAME As String

	Private _ENCRYPTED_PASSWORD As String

	Private _INITIAL_PASSWORD As Boolean

	Private _LAST_PASSWORD_CHANGE As Nullable(Of Date)

	Private _LAST_LOGIN_DATE As Nullable(Of Date)

	Private _LAST_LOGIN_DATE2 As Nullable(Of Date)

	Private _FAILED_COUNT As Integer

	Private _LOCK As Boolean

	Private _DISABLED As Boolean

	Private _DATE_CREATED As Date

	''' <summary>
	''' IsPrimaryKey makes OPERATOR_ID the key of the DataContext's identity cache, so loading one
	''' id twice through one DataContext gives the same object, and SubmitChanges finds the row to
	''' update or delete by it.
	''' </summary>
	<Column(Storage:="_OPERATOR_ID", DbType:="VarChar(50) NOT NULL", CanBeNull:=False, IsPrimaryKey:=True)> _
	Public Property OPERATOR_ID() As String
		Get
			Return Me._OPERATOR_ID
		End Get
		Set(value As String)
			' String.Equals here is ordinal and case-sensitive and counts two Nothing values as
			' equal: "abc" over "ABC" is stored, while Nothing over Nothing leaves the field as it
			' is.
			If (String.Equals(Me._OPERATOR_ID, value) = False) Then
				Me._OPERATOR_ID = value
			End If
		End Set
	End Property

	<Column(Storage:="_OPERATOR_NAME", DbType:="VarChar(50) NOT NULL", CanBeNull:=False)> _
	Public Property OPERATOR_NAME() As String
		Get
			Return Me._OPERATOR_NAME
		End Get
		Set(value As String)
			If (String.Equals(Me._OPERATOR_NAME, value) = False) Then
				Me._OPERATOR_NAME = value
			End If
		End Set
	End Property

	''' <summary>
	''' The setter stores the string as given; nothing in this class encrypts it or checks its
	''' length against the 256 of the column.
	''' </summary>
	<Column(Storage:="_ENCRYPTED_PASSWORD", DbType:="VarChar(256) NOT NULL", CanBeNull:=False)> _
	Public Property ENCRYPTED_PASSWORD() As String
		Get
			Return Me._ENCRYPTED_PASSWORD
		End Get
		Set(value As String)
			If (String.Equals(Me._ENCRYPTED_PASSWORD, value) = False) Then
				Me._ENCRYPTED_PASSWORD = value
			End If
		End Set
	End Property

	<Column(Storage:="_INITIAL_PASSWORD", DbType:="Bit NOT NULL")> _
	Public Property INITIAL_PASSWORD() As Boolean
		Get
			Return Me._INITIAL_PASSWORD
		End Get
		Set(value As Boolean)
			If ((Me._INITIAL_PASSWORD = value) _
						= False) Then
				Me._INITIAL_PASSWORD = value
			End If
		End Set
	End Property

	''' <summary>
	''' A NULL column reads as Nothing here, unlike AccountInfo.LAST_PASSWORD_CHANGE, which is a
	''' plain Date.
	''' </summary>
	<Column(Storage:="_LAST_PASSWORD_CHANGE", DbType:="DateTime")> _
	Public Property LAST_PASSWORD_CHANGE() As Nullable(Of Date)
		Get
			Return Me._LAST_PASSWORD_CHANGE
		End Get
		Set(value As Nullable(Of Date))
			' Nullable.Equals needs no HasValue check first: Nothing against Nothing is equal, and
			' Nothing against any date is not.
			If (Me._LAST_PASSWORD_CHANGE.Equals(value) = False) Then
				Me._LAST_PASSWORD_CHANGE = value
			End If
		End Set
	End Property

	<Column(Storage:="_LAST_LOGIN_DATE", DbType:="DateTime")> _
	Public Property LAST_LOGIN_DATE() As Nullable(Of Date)
		Get
			Return Me._LAST_LOGIN_DATE
		End Get
		Set(value As Nullable(Of Date))
			If (Me._LAST_LOGIN_DATE.Equals(value) = False) Then
				Me._LAST_LOGIN_DATE = value
			End If
		End Set
	End Property

	<Column(Storage:="_LAST_LOGIN_DATE2", DbType:="DateTime")> _
	Public Property LAST_LOGIN_DATE2() As Nullable(Of Date)
		Get
			Return Me._LAST_LOGIN_DATE2
		End Get
		Set(value As Nullable(Of Date))
			If (Me._LAST_LOGIN_DATE2.Equals(value) = False) Then
				Me._LAST_LOGIN_DATE2 = value
			End If
		End Set
	End Property

	<Column(Storage:="_FAILED_COUNT", DbType:="Int NOT NULL")> _
	Public Property FAILED_COUNT() As Integer
		Get
			Return Me._FAILED_COUNT
		End Get
		Set(value As Integer)
			If ((Me._FAILED_COUNT = value) _
						= False) Then
				Me._FAILED_COUNT = value
			End If
		End Set
	End Property

	<Column(Storage:="_LOCK", DbType:="Bit NOT NULL")> _
	Public Property LOCK() As Boolean
		Get
			Return Me._LOCK
		End Get
		Set(value As Boolean)
			If ((Me._LOCK = value) _
						= False) Then
				Me._LOCK = value
			End If
		End Set
	End Property

	<Column(Storage:="_DISABLED", DbType:="Bit NOT NULL")> _
	Public Property DISABLED() As Boolean
		Get
			Return Me._DISABLED
		End Get
		Set(value As Boolean)
			If ((Me._DISABLED = value) _
						= False) Then
				Me._DISABLED = value
			End If
		End Set
	End Property

	''' <summary>
	''' A Date never assigned is 0001-01-01, earlier than the 1753-01-01 floor of the SQL Server
	''' DateTime type, so a new MstUser needs DATE_CREATED set before it is inserted.
	''' </summary>
	<Column(Storage:="_DATE_CREATED", DbType:="DateTime NOT NULL")> _
	Public Property DATE_CREATED() As Date
		Get
			Return Me._DATE_CREATED
		End Get
		Set(value As Date)
			If ((Me._DATE_CREATED = value) _
						= False) Then
				Me._DATE_CREATED = value
			End If
		End Set
	End Property

End Class
