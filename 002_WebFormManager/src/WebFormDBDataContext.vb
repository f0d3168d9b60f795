' Defines LINQ to SQL entity classes that map rows of dbo.MstRole and dbo.MapRole to objects, with
' the data context class left empty in this part. Each property setter writes only when the new
' value differs from the stored one. MstRole raises PropertyChanging before the write and
' PropertyChanged after it, so a listener such as the context's change tracker sees the old state
' first. MapRole runs only its partial hooks and raises no events.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

Partial Public Class WebFormDBDataContext

End Class

''' <summary>
''' Represents a row in table dbo.MstRole.
''' </summary>
<Table(Name:="dbo.MstRole")>
    Partial Public Class [MstRole]
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance, holding an empty property name, serves every PropertyChanging raise, so
    ''' Changing listeners cannot tell which property is about to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _ROLE_ID As Integer

    Private _ROLE_NAME As String

#Region "Extensibility Method Declarations"
    Partial Private Sub OnCreated()
    End Sub
    Partial Private Sub OnROLE_IDChanging(value As Integer)
    End Sub
    Partial Private Sub OnROLE_IDChanged()
    End Sub
    Partial Private Sub OnROLE_NAMEChanging(value As String)
    End Sub
    Partial Private Sub OnROLE_NAMEChanged()
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        OnCreated()
    End Sub

    <Column(Storage:="_ROLE_ID", DbType:="Int NOT NULL", IsPrimaryKey:=True)>
    Public Property ROLE_ID() As Integer
        Get
            Return Me._ROLE_ID
        End Get
        Set(value As Integer)
            ' Setting ROLE_ID from 5 to 5 skips the whole block, so no hooks or events fire for an
            ' unchanged value.
            If ((Me._ROLE_ID = value) _
                        = False) Then
                OnROLE_IDChanging(value)
                ' Raised before the field is assigned so listeners can still read the old value;
                ' moving it after the assignment would hide the prior state.
                Me.SendPropertyChanging()
                Me._ROLE_ID = value
                Me.SendPropertyChanged("ROLE_ID")
                Me.OnROLE_IDChanged()
            End If
        End Set
    End Property

    <Column(Storage:="_ROLE_NAME", DbType:="VarChar(100) NOT NULL", CanBeNull:=False)>
    Public Property ROLE_NAME() As String
        Get
            Return Me._ROLE_NAME
        End Get
        Set(value As String)
            ' The shared String.Equals compares ordinally and accepts Nothing on either side, so
            ' "Admin" to "admin" counts as a change while Nothing to Nothing does not.
            If (String.Equals(Me._ROLE_NAME, value) = False) Then
                OnROLE_NAMEChanging(value)
                Me.SendPropertyChanging()
                Me._ROLE_NAME = value
                Me.SendPropertyChanged("ROLE_NAME")
                Me.OnROLE_NAMEChanged()
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' A new args object is built per call, carrying the name of the property that just changed.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing)) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

''' <summary>
''' Represents a row in table dbo.MapRole.
''' </summary>
<Table(Name:="dbo.MapRole")>
    Partial Public Class [MapRole]

    Private _OPERATOR_ID As String

    Private _ROLE_ID As Integer

#Region "Extensibility Method Declarations"
    Partial Private Sub OnCreated()
    End Sub
    Partial Private Sub OnOPERATOR_IDChanging(value As String)
    End Sub
    Partial Private Sub OnOPERATOR_IDChanged()
    End Sub
    Partial Private Sub OnROLE_IDChanging(value As Integer)
    End Sub
    Partial Private Sub OnROLE_IDChanged()
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        OnCreated()
    End Sub

    <Column(Storage:="_OPERATOR_ID", DbType:="VarChar(50) NOT NULL", CanBeNull:=False)>
    Public Property OPERATOR_ID() As String
        Get
            Return Me._OPERATOR_ID
        End Get
        Set(value As String)
            ' Unlike MstRole, this setter raises no change events, so listeners hear nothing about
            ' updates to this entity.
            If (String.Equals(Me._OPERATOR_ID, value) = False) Then
                OnOPERATOR_IDChanging(value)
                Me._OPERATOR_ID = value
                Me.OnOPERATOR_IDChanged()
            End If
        End Set
    End Property

    <Column(Storage:="_ROLE_ID", DbType:="Int NOT NULL")>
    Public Property ROLE_ID() As Integer
        Get
            Return Me._ROLE_ID
        End Get
        Set(value As Integer)
            If ((Me._ROLE_ID = value) _
                        = False) Then
                OnROLE_IDChanging(value)
                Me._ROLE_ID = value
                Me.OnROLE_IDChanged()
            End If
        End Set
    End Property
End Class
