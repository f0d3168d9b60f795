Imports System.Data.Linq
Imports System.Reflection

<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="WebForm")>  _
Partial Public Class WebFormDBDataContext
	Inherits System.Data.Linq.DataContext
	
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New System.Data.Linq.Mapping.AttributeMappingSource
	
	#Region "Extensibility Method Definitions"
	Partial Private Sub OnCreated()
	End Sub
	#End Region
	
	Public Sub New()
		MyBase.New(Global.WebFormManager.Util.GetConnectionString(), mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public ReadOnly Property MstRole() As System.Data.Linq.Table(Of MstRole)
		Get
			Return Me.GetTable(Of MstRole)
		End Get
	End Property
	
	Public ReadOnly Property MapRole() As System.Data.Linq.Table(Of MapRole)
		Get
			Return Me.GetTable(Of MapRole)
		End Get
	End Property
	
	Public ReadOnly Property RequestData() As System.Data.Linq.Table(Of RequestData)
		Get
			Return Me.GetTable(Of RequestData)
		End Get
	End Property
	
	Public ReadOnly Property StatusHistory() As System.Data.Linq.Table(Of StatusHistory)
		Get
			Return Me.GetTable(Of StatusHistory)
		End Get
	End Property
	
	Public ReadOnly Property MstUser() As System.Data.Linq.Table(Of MstUser)
		Get
			Return Me.GetTable(Of MstUser)
		End Get
	End Property
	
	Public ReadOnly Property LoginLog() As System.Data.Linq.Table(Of LoginLog)
		Get
			Return Me.GetTable(Of LoginLog)
		End Get
	End Property
	
	Public ReadOnly Property DownloadLog() As System.Data.Linq.Table(Of DownloadLog)
		Get
			Return Me.GetTable(Of DownloadLog)
		End Get
	End Property
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.GetUserRole", IsComposable:=true)>  _
	Public Function GetUserRole(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As String
		Return CType(Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID).ReturnValue,String)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.insertRoleMap")>  _
	Public Function insertRoleMap(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="ROLE_ID", DbType:="Int")> ByVal rOLE_ID As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, rOLE_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.insertUserMst")>  _
	Public Function insertUserMst(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="ENCRYPTED_PASSWORD", DbType:="VarChar(256)")> ByVal eNCRYPTED_PASSWORD As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_NAME", DbType:="VarChar(50)")> ByVal oPERATOR_NAME As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, eNCRYPTED_PASSWORD, oPERATOR_NAME)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.deleteRoleMap")>  _
	Public Function deleteRoleMap(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.checkPassword")>  _
	Public Function checkPassword(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="AUTH", DbType:="Bit")> ByRef aUTH As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="ENCRYPTED_PASSWORD", DbType:="VarChar(256)")> ByVal eNCRYPTED_PASSWORD As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), aUTH, oPERATOR_ID, eNCRYPTED_PASSWORD)
		aUTH = CType(result.GetParameterValue(0),System.Nullable(Of Boolean))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.updateStatus")>  _
	Public Function updateStatus(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SEQ_ID", DbType:="Int")> ByVal sEQ_ID As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="STATUS", DbType:="Int")> ByVal sTATUS As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="STATUS_TEXT", DbType:="VarChar(100)")> ByVal sTATUS_TEXT As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), sEQ_ID, sTATUS, sTATUS_TEXT)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.insertStatusHistory")>  _
	Public Function insertStatusHistory(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SEQ_ID", DbType:="Int")> ByVal sEQ_ID As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OLD_STATUS", DbType:="Int")> ByVal oLD_STATUS As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OLD_STATUS_TEXT", DbType:="VarChar(100)")> ByVal oLD_STATUS_TEXT As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="NEW_STATUS", DbType:="Int")> ByVal nEW_STATUS As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="NEW_STATUS_TEXT", DbType:="VarChar(100)")> ByVal nEW_STATUS_TEXT As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="COMMENT", DbType:="VarChar(1024)")> ByVal cOMMENT As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), sEQ_ID, oLD_STATUS, oLD_STATUS_TEXT, nEW_STATUS, nEW_STATUS_TEXT, cOMMENT, oPERATOR_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.checkUserLock")>  _
	Public Function checkUserLock(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOCK", DbType:="Bit")> ByRef lOCK As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), lOCK, oPERATOR_ID)
		lOCK = CType(result.GetParameterValue(0),System.Nullable(Of Boolean))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.checkUserDisabled")>  _
	Public Function checkUserDisabled(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="DISABLED", DbType:="Bit")> ByRef dISABLED As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), dISABLED, oPERATOR_ID)
		dISABLED = CType(result.GetParameterValue(0),System.Nullable(Of Boolean))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.incrementFailedCount")>  _
	Public Function incrementFailedCount(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.resetFailedCount")>  _
	Public Function resetFailedCount(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.updateUserLock")>  _
	Public Function updateUserLock(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOCK", DbType:="Bit")> ByVal lOCK As System.Nullable(Of Boolean)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, lOCK)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.updateLastLoginDate")>  _
	Public Function updateLastLoginDate(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.updateUserMst")>  _
	Public Function updateUserMst(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_NAME", DbType:="VarChar(50)")> ByVal oPERATOR_NAME As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOCK", DbType:="Bit")> ByVal lOCK As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="DISABLED", DbType:="Bit")> ByVal dISABLED As System.Nullable(Of Boolean)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, oPERATOR_NAME, lOCK, dISABLED)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.updatePassword")>  _
	Public Function updatePassword(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="INITIAL_PASSWORD", DbType:="Bit")> ByVal iNITIAL_PASSWORD As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="ENCRYPTED_PASSWORD", DbType:="VarChar(256)")> ByVal eNCRYPTED_PASSWORD As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, iNITIAL_PASSWORD, eNCRYPTED_PASSWORD)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.insertLoginLog")>  _
	Public Function insertLoginLog(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOGIN_SUCCESSFUL", DbType:="Bit")> ByVal lOGIN_SUCCESSFUL As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="IP_ADDRESS", DbType:="VarChar(256)")> ByVal iP_ADDRESS As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SESSION_ID", DbType:="VarChar(256)")> ByVal sESSION_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, lOGIN_SUCCESSFUL, iP_ADDRESS, sESSION_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.insertDownloadLog")>  _
	Public Function insertDownloadLog(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="OPERATOR_ID", DbType:="VarChar(50)")> ByVal oPERATOR_ID As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="DOWNLOAD_FILENAME", DbType:="VarChar(256)")> ByVal dOWNLOAD_FILENAME As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="DOWNLOAD_COUNT", DbType:="Int")> ByVal dOWNLOAD_COUNT As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="IP_ADDRESS", DbType:="VarChar(256)")> ByVal iP_ADDRESS As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SESSION_ID", DbType:="VarChar(256)")> ByVal sESSION_ID As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), oPERATOR_ID, dOWNLOAD_FILENAME, dOWNLOAD_COUNT, iP_ADDRESS, sESSION_ID)
		Return CType(result.ReturnValue,Integer)
	End Function
End Class
