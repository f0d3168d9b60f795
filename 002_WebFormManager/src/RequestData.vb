Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.RequestData, one row per application sent from the form. SEQ_ID is made by the database.
''' </summary>
<Table(Name:="dbo.RequestData")> _
Public Class RequestData

	''' <summary>
	''' As in MstUser, the columns are read into these fields through their Storage names, not
	''' through the setters.
	''' </summary>
	Private _SEQ_ID As Integer

	Private _SEI_KANJI As String

	Private _MEI_KANJI As String

	Private _SEI_KANA As String

	Private _MEI_KANA As String

	Private _BIRTH_DATE As String

	Private _GENDER As Nullable(Of Integer)

	Private _GENDER_TEXT As String

	Private _ZIP1 As String

	Private _ZIP2 As String

	Private _ADDRESS1 As String

	Private _ADDRESS2 As String

	Private _ADDRESS3 As String

	Private _ADDRESS4 As String

	Private _TEL1 As String

	Private _TEL2 As String

	Private _TEL3 As String

	Private _M_TEL1 As String

	Private _M_TEL2 As String

	Private _M_TEL3 As String

	Private _E_MAIL As String

	Private _OCCUPATION As Nullable(Of Integer)

	Private _OCCUPATION_TEXT As String

	Private _IP_ADDRESS As String

	Private _SESSION_ID As String

	Private _REQUEST_DATE As Date

	Private _STATUS As Integer

	Private _STATUS_TEXT As String

	''' <summary>
	''' IDENTITY with IsDbGenerated means LINQ to SQL leaves SEQ_ID out of the INSERT and, once
	''' SubmitChanges has run, writes the value the database made into _SEQ_ID; until then a new
	''' RequestData holds 0, so several unsaved ones all share that value.
	''' </summary>
	<Column(Storage:="_SEQ_ID", DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
	Public Property SEQ_ID() As Integer
		Get
			Return Me._SEQ_ID
		End Get
		Set(value As Integer)
			If ((Me._SEQ_ID = value) _
						= False) Then
				Me._SEQ_ID = value
			End If
		End Set
	End Property

	''' <summary>
	''' VarChar, not NVarChar: text passes through the code page of the column's collation, so a
	''' character that code page lacks is not stored as entered. The same holds for every text
	''' column below.
	''' </summary>
	<Column(Storage:="_SEI_KANJI", DbType:="VarChar(50)")> _
	Public Property SEI_KANJI() As String
		Get
			Return Me._SEI_KANJI
		End Get
		Set(value As String)
			If (String.Equals(Me._SEI_KANJI, value) = False) Then
				Me._SEI_KANJI = value
			End If
		End Set
	End Property

	<Column(Storage:="_MEI_KANJI", DbType:="VarChar(50)")> _
	Public Property MEI_KANJI() As String
		Get
			Return Me._MEI_KANJI
		End Get
		Set(value As String)
			If (String.Equals(Me._MEI_KANJI, value) = False) Then
				Me._MEI_KANJI = value
			End If
		End Set
	End Property

	<Column(Storage:="_SEI_KANA", DbType:="VarChar(50)")> _
	Public Property SEI_KANA() As String
		Get
			Return Me._SEI_KANA
		End Get
		Set(value As String)
			If (String.Equals(Me._SEI_KANA, value) = False) Then
				Me._SEI_KANA = value
			End If
		End Set
	End Property

	<Column(Storage:="_MEI_KANA", DbType:="VarChar(50)")> _
	Public Property MEI_KANA() As String
		Get
			Return Me._MEI_KANA
		End Get
		Set(value As String)
			If (String.Equals(Me._MEI_KANA, value) = False) Then
				Me._MEI_KANA = value
			End If
		End Set
	End Property

	''' <summary>
	''' The birth date is text of at most 8 characters, not a date: nothing here parses or checks
	''' it, and comparing or sorting it goes by characters, so only values of one fixed width order
	''' like the dates they spell.
	''' </summary>
	<Column(Storage:="_BIRTH_DATE", DbType:="VarChar(8)")> _
	Public Property BIRTH_DATE() As String
		Get
			Return Me._BIRTH_DATE
		End Get
		Set(value As String)
			If (String.Equals(Me._BIRTH_DATE, value) = False) Then
				Me._BIRTH_DATE = value
			End If
		End Set
	End Property

	''' <summary>
	''' The code and GENDER_TEXT are separate columns that this class never keeps in step: setting
	''' one leaves the other as it was, and either may be NULL.
	''' </summary>
	<Column(Storage:="_GENDER", DbType:="Int")> _
	Public Property GENDER() As Nullable(Of Integer)
		Get
			Return Me._GENDER
		End Get
		Set(value As Nullable(Of Integer))
			' Nullable(Of Integer).Equals sees Nothing and 0 as different, so setting GENDER from
			' Nothing to 0 is stored rather than skipped.
			If (Me._GENDER.Equals(value) = False) Then
				Me._GENDER = value
			End If
		End Set
	End Property

	<Column(Storage:="_GENDER_TEXT", DbType:="VarChar(100)")> _
	Public Property GENDER_TEXT() As String
		Get
			Return Me._GENDER_TEXT
		End Get
		Set(value As String)
			If (String.Equals(Me._GENDER_TEXT, value) = False) Then
				Me._GENDER_TEXT = value
			End If
		End Set
	End Property

	''' <summary>
	''' ZIP1 and ZIP2 are separate VarChar(10) columns that may each be NULL; nothing here joins or
	''' checks them.
	''' </summary>
	<Column(Storage:="_ZIP1", DbType:="VarChar(10)")> _
	Public Property ZIP1() As String
		Get
			Return Me._ZIP1
		End Get
		Set(value As String)
			If (String.Equals(Me._ZIP1, value) = False) Then
				Me._ZIP1 = value
			End If
		End Set
	End Property

	<Column(Storage:="_ZIP2", DbType:="VarChar(10)")> _
	Public Property ZIP2() As String
		Get
			Return Me._ZIP2
		End Get
		Set(value As String)
			If (String.Equals(Me._ZIP2, value) = False) Then
				Me._ZIP2 = value
			End If
		End Set
	End Property

	<Column(Storage:="_ADDRESS1", DbType:="VarChar(60)")> _
	Public Property ADDRESS1() As String
		Get
			Return Me._ADDRESS1
		End Get
		Set(value As String)
			If (String.Equals(Me._ADDRESS1, value) = False) Then
				Me._ADDRESS1 = value
			End If
		End Set
	End Property

	<Column(Storage:="_ADDRESS2", DbType:="VarChar(60)")> _
	Public Property ADDRESS2() As String
		Get
			Return Me._ADDRESS2
		End Get
		Set(value As String)
			If (String.Equals(Me._ADDRESS2, value) = False) Then
				Me._ADDRESS2 = value
			End If
		End Set
	End Property

	<Column(Storage:="_ADDRESS3", DbType:="VarChar(80)")> _
	Public Property ADDRESS3() As String
		Get
			Return Me._ADDRESS3
		End Get
		Set(value As String)
			If (String.Equals(Me._ADDRESS3, value) = False) Then
				Me._ADDRESS3 = value
			End If
		End Set
	End Property

	<Column(Storage:="_ADDRESS4", DbType:="VarChar(80)")> _
	Public Property ADDRESS4() As String
		Get
			Return Me._ADDRESS4
		End Get
		Set(value As String)
			If (String.Equals(Me._ADDRESS4, value) = False) Then
				Me._ADDRESS4 = value
			End If
		End Set
	End Property

	''' <summary>
	''' TEL1 to TEL3 and M_TEL1 to M_TEL3 are each a separate VarChar(10) column that may be NULL; a
	''' number is stored only as its parts, and nothing here joins them or checks their digits.
	''' </summary>
	<Column(Storage:="_TEL1", DbType:="VarChar(10)")> _
	Public Property TEL1() As String
		Get
			Return Me._TEL1
		End Get
		Set(value As String)
			If (String.Equals(Me._TEL1, value) = False) Then
				Me._TEL1 = value
			End If
		End Set
	End Property

	<Column(Storage:="_TEL2", DbType:="VarChar(10)")> _
	Public Property TEL2() As String
		Get
			Return Me._TEL2
		End Get
		Set(value As String)
			If (String.Equals(Me._TEL2, value) = False) Then
				Me._TEL2 = value
			End If
		End Set
	End Property

	<Column(Storage:="_TEL3", DbType:="VarChar(10)")> _
	Public Property TEL3() As String
		Get
			Return Me._TEL3
		End Get
		Set(value As String)
			If (String.Equals(Me._TEL3, value) = False) Then
				Me._TEL3 = value
			End If
		End Set
	End Property

	<Column(Storage:="_M_TEL1", DbType:="VarChar(10)")> _
	Public Property M_TEL1() As String
		Get
			Return Me._M_TEL1
		End Get
		Set(value As String)
			If (String.Equals(Me._M_TEL1, value) = False) Then
				Me._M_TEL1 = value
			End If
		End Set
	End Property

	<Column(Storage:="_M_TEL2", DbType:="VarChar(10)")> _
	Public Property M_TEL2() As String
		Get
			Return Me._M_TEL2
		End Get
		Set(value As String)
			If (String.Equals(Me._M_TEL2, value) = False) Then
				Me._M_TEL2 = value
			End If
		End Set
	End Property

	<Column(Storage:="_M_TEL3", DbType:="VarChar(10)")> _
	Public Property M_TEL3() As String
		Get
			Return Me._M_TEL3
		End Get
		Set(value As String)
			If (String.Equals(Me._M_TEL3, value) = False) Then
				Me._M_TEL3 = value
			End If
		End Set
	End Property

	<Column(Storage:="_E_MAIL", DbType:="VarChar(100)")> _
	Public Property E_MAIL() As String
		Get
			Return Me._E_MAIL
		End Get
		Set(value As String)
			If (String.Equals(Me._E_MAIL, value) = False) Then
				Me._E_MAIL = value
			End If
		End Set
	End Property

	''' <summary>
	''' OCCUPATION pairs with OCCUPATION_TEXT the same way GENDER pairs with GENDER_TEXT: two
	''' independent nullable columns.
	''' </summary>
	<Column(Storage:="_OCCUPATION", DbType:="Int")> _
	Public Property OCCUPATION() As Nullable(Of Integer)
		Get
			Return Me._OCCUPATION
		End Get
		Set(value As Nullable(Of Integer))
			If (Me._OCCUPATION.Equals(value) = False) Then
				Me._OCCUPATION = value
			End If
		End Set
	End Property

	<Column(Storage:="_OCCUPATION_TEXT", DbType:="VarChar(100)")> _
	Public Property OCCUPATION_TEXT() As String
		Get
			Return Me._OCCUPATION_TEXT
		End Get
		Set(value As String)
			If (String.Equals(Me._OCCUPATION_TEXT, value) = False) Then
				Me._OCCUPATION_TEXT = value
			End If
		End Set
	End Property

	''' <summary>
	''' IP_ADDRESS and SESSION_ID are plain text of up to 100 characters; the class records what it
	''' is given and checks no format.
	''' </summary>
	<Column(Storage:="_IP_ADDRESS", DbType:="VarChar(100)")> _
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

	<Column(Storage:="_SESSION_ID", DbType:="VarChar(100)")> _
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

	''' <summary>
	''' REQUEST_DATE is NOT NULL, and a Date never assigned is 0001-01-01, earlier than the
	''' 1753-01-01 floor of the SQL Server DateTime type, so it has to be set on each new
	''' RequestData before it is saved.
	''' </summary>
	<Column(Storage:="_REQUEST_DATE", DbType:="DateTime NOT NULL")> _
	Public Property REQUEST_DATE() As Date
		Get
			Return Me._REQUEST_DATE
		End Get
		Set(value As Date)
			If ((Me._REQUEST_DATE = value) _
						= False) Then
				Me._REQUEST_DATE = value
			End If
		End Set
	End Property

	''' <summary>
	''' STATUS is a plain Integer, so a new RequestData starts at 0 unless it is set; the class does
	''' not tie it to STATUS_TEXT.
	''' </summary>
	<Column(Storage:="_STATUS", DbType:="Int NOT NULL")> _
	Public Property STATUS() As Integer
		Get
			Return Me._STATUS
		End Get
		Set(value As Integer)
			If ((Me._STATUS = value) _
						= False) Then
				Me._STATUS = value
			End If
		End Set
	End Property

	''' <summary>
	''' Unlike the other text columns here, STATUS_TEXT is declared NOT NULL with CanBeNull False,
	''' so it is the one text value a new row must carry before it is inserted.
	''' </summary>
	<Column(Storage:="_STATUS_TEXT", DbType:="VarChar(100) NOT NULL", CanBeNull:=False)> _
	Public Property STATUS_TEXT() As String
		Get
			Return Me._STATUS_TEXT
		End Get
		Set(value As String)
			If (String.Equals(Me._STATUS_TEXT, value) = False) Then
				Me._STATUS_TEXT = value
			End If
		End Set
	End Property

End Class
