' Maps rows of the dbo.LoginLog table for LINQ to SQL, each holding an attempt's operator,
' outcome, time, IP address and session. The Storage names let loaded rows write the private
' fields directly, past the setters.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.LoginLog")> _
Public Class LoginLog

	Private _OPERATOR_ID As String

	''' <summary>
	''' Maps to a Bit column; a new instance starts as False, so a row inserted without setting it
	''' is stored as an unsuccessful login.
	''' </summary>
	Private _LOGIN_SUCCESSFUL As Boolean

	Private _LOGIN_DATE As Date

	Private _IP_ADDRESS As String

	Private _SESSION_ID As String

	<Column(Storage:="_OPERATOR_ID", DbType:="VarChar(50) NOT NULL", CanBeNull:=False)> _
	Public Property OPERATOR_ID() As String
		Get
			Return Me._OPERATOR_ID
		End Get
		Set(value As String)
			' Shared String.Equals compares ordinally and accepts Nothing on either side, so
			' assigning Nothing over Nothing does nothing; a Nothing left here conflicts with
			' CanBeNull:=False when the row is saved.
			If (String.Equals(Me._OPERATOR_ID, value) = False) Then
				Me._OPERATOR_ID = value
			End If
		End Set
	End Property

	<Column(Storage:="_LOGIN_SUCCESSFUL", DbType:="Bit NOT NULL")> _
	Public Property LOGIN_SUCCESSFUL() As Boolean
		Get
			Return Me._LOGIN_SUCCESSFUL
		End Get
		Set(value As Boolean)
			If ((Me._LOGIN_SUCCESSFUL = value) _
						= False) Then
				Me._LOGIN_SUCCESSFUL = value
			End If
		End Set
	End Property

	<Column(Storage:="_LOGIN_DATE", DbType:="DateTime NOT NULL")> _
	Public Property LOGIN_DATE() As Date
		Get
			Return Me._LOGIN_DATE
		End Get
		Set(value As Date)
			If ((Me._LOGIN_DATE = value) _
						= False) Then
				Me._LOGIN_DATE = value
			End If
		End Set
	End Property

	<Column(Storage:="_IP_ADDRESS", DbType:="VarChar(256) NOT NULL", CanBeNull:=False)> _
	Public Property IP_ADDRESS() As String
		Get
			Return Me._IP_ADDRESS
		End Get
		Set(value As String)
			If (String.Equals(Me._IP_ADDRESS, value) = False) Then
				Me._IP_ADDRESS = value
			End If
		End Set
	End Property

	<Column(Storage:="_SESSION_ID", DbType:="VarChar(256) NOT NULL", CanBeNull:=False)> _
	Public Property SESSION_ID() As String
		Get
			Return Me._SESSION_ID
		End Get
		Set(value As String)
			If (String.Equals(Me._SESSION_ID, value) = False) Then
				Me._SESSION_ID = value
			End If
		End Set
	End Property

End Class
