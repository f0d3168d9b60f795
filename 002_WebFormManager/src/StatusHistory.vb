' Maps rows of dbo.StatusHistory for LINQ to SQL, each row recording a change from one status to
' another, tagged with SEQ_ID, a comment, a time and an operator. Each status is kept twice, as an
' integer code and as its text, and nothing here keeps the pair consistent, so callers set both.
' Loaded rows fill the private fields through the Storage names, skipping the setters.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.StatusHistory")> _
Public Class StatusHistory

	Private _SEQ_ID As Integer

	Private _OLD_STATUS As Integer

	Private _OLD_STATUS_TEXT As String

	Private _NEW_STATUS As Integer

	Private _NEW_STATUS_TEXT As String

	Private _COMMENT As String

	Private _CREATE_DATE As Date

	Private _OPERATOR_ID As String

	''' <summary>
	''' A plain Int column with no identity or key marking, so it holds whatever the caller assigns,
	''' or zero if left unset.
	''' </summary>
	<Column(Storage:="_SEQ_ID", DbType:="Int NOT NULL")> _
	Public Property SEQ_ID() As Integer
		Get
			Return Me._SEQ_ID
		End Get
		Set(value As Integer)
			' Value-type setters compare with = and assign only on a change; since no notification
			' is raised, the guard only skips a redundant write.
			If ((Me._SEQ_ID = value) _
						= False) Then
				Me._SEQ_ID = value
			End If
		End Set
	End Property

	<Column(Storage:="_OLD_STATUS", DbType:="Int NOT NULL")> _
	Public Property OLD_STATUS() As Integer
		Get
			Return Me._OLD_STATUS
		End Get
		Set(value As Integer)
			If ((Me._OLD_STATUS = value) _
						= False) Then
				Me._OLD_STATUS = value
			End If
		End Set
	End Property

	<Column(Storage:="_OLD_STATUS_TEXT", DbType:="VarChar(100) NOT NULL", CanBeNull:=False)> _
	Public Property OLD_STATUS_TEXT() As String
		Get
			Return Me._OLD_STATUS_TEXT
		End Get
		Set(value As String)
			If (String.Equals(Me._OLD_STATUS_TEXT, value) = False) Then
				Me._OLD_STATUS_TEXT = value
			End If
		End Set
	End Property

	<Column(Storage:="_NEW_STATUS", DbType:="Int NOT NULL")> _
	Public Property NEW_STATUS() As Integer
		Get
			Return Me._NEW_STATUS
		End Get
		Set(value As Integer)
			If ((Me._NEW_STATUS = value) _
						= False) Then
				Me._NEW_STATUS = value
			End If
		End Set
	End Property

	<Column(Storage:="_NEW_STATUS_TEXT", DbType:="VarChar(100) NOT NULL", CanBeNull:=False)> _
	Public Property NEW_STATUS_TEXT() As String
		Get
			Return Me._NEW_STATUS_TEXT
		End Get
		Set(value As String)
			If (String.Equals(Me._NEW_STATUS_TEXT, value) = False) Then
				Me._NEW_STATUS_TEXT = value
			End If
		End Set
	End Property

	''' <summary>
	''' The column holds at most 1024 characters and rejects NULL, so a row without a comment needs
	''' an empty string here, not Nothing.
	''' </summary>
	<Column(Storage:="_COMMENT", DbType:="VarChar(1024) NOT NULL", CanBeNull:=False)> _
	Public Property COMMENT() As String
		Get
			Return Me._COMMENT
		End Get
		Set(value As String)
			If (String.Equals(Me._COMMENT, value) = False) Then
				Me._COMMENT = value
			End If
		End Set
	End Property

	<Column(Storage:="_CREATE_DATE", DbType:="DateTime NOT NULL")> _
	Public Property CREATE_DATE() As Date
		Get
			Return Me._CREATE_DATE
		End Get
		Set(value As Date)
			If ((Me._CREATE_DATE = value) _
						= False) Then
				Me._CREATE_DATE = value
			End If
		End Set
	End Property

	<Column(Storage:="_OPERATOR_ID", DbType:="VarChar(50) NOT NULL", CanBeNull:=False)> _
	Public Property OPERATOR_ID() As String
		Get
			Return Me._OPERATOR_ID
		End Get
		Set(value As String)
			If (String.Equals(Me._OPERATOR_ID, value) = False) Then
				Me._OPERATOR_ID = value
			End If
		End Set
	End Property

End Class
