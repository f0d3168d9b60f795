' Maps rows of the dbo.DownloadLog table to objects for LINQ to SQL, one instance per row, with
' each Column attribute binding a property to its private backing field. Because every Column
' names a Storage field, rows read from the database fill the fields directly and skip the
' setters. Values set in code go through setters that assign only when the value differs. The
' class raises no change events, so a DataContext finds edits by comparing against its original
' copy.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.DownloadLog")> _
Public Class DownloadLog

	Private _OPERATOR_ID As String

	Private _DOWNLOAD_FILENAME As String

	Private _DOWNLOAD_COUNT As Integer

	''' <summary>
	''' Starts as Date.MinValue, which is below the range of SQL DateTime, so it must be set before
	''' the row is inserted.
	''' </summary>
	Private _DOWNLOAD_DATE As Date

	Private _IP_ADDRESS As String

	Private _SESSION_ID As String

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

	<Column(Storage:="_DOWNLOAD_FILENAME", DbType:="VarChar(256) NOT NULL", CanBeNull:=False)> _
	Public Property DOWNLOAD_FILENAME() As String
		Get
			Return Me._DOWNLOAD_FILENAME
		End Get
		Set(value As String)
			If (String.Equals(Me._DOWNLOAD_FILENAME, value) = False) Then
				Me._DOWNLOAD_FILENAME = value
			End If
		End Set
	End Property

	<Column(Storage:="_DOWNLOAD_COUNT", DbType:="Int NOT NULL")> _
	Public Property DOWNLOAD_COUNT() As Integer
		Get
			Return Me._DOWNLOAD_COUNT
		End Get
		Set(value As Integer)
			If ((Me._DOWNLOAD_COUNT = value) _
						= False) Then
				Me._DOWNLOAD_COUNT = value
			End If
		End Set
	End Property

	<Column(Storage:="_DOWNLOAD_DATE", DbType:="DateTime NOT NULL")> _
	Public Property DOWNLOAD_DATE() As Date
		Get
			Return Me._DOWNLOAD_DATE
		End Get
		Set(value As Date)
			If ((Me._DOWNLOAD_DATE = value) _
						= False) Then
				Me._DOWNLOAD_DATE = value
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
