Imports System.Net
Imports System.Net.Http
Imports Npgsql

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A browser for the tests: one cookie jar, so one session, on one started part. Redirects are
''' followed, and Url is where the last request ended.
''' </summary>
Public Class Site
    Public ReadOnly Client As HttpClient
    Public Property Url As String
    Public Property Status As HttpStatusCode

    Public Sub New(baseUrl As String)
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(baseUrl)}
    End Sub

    Public Shared Function WebForm() As Site
        Return New Site(If(Environment.GetEnvironmentVariable("WEBFORM_URL"), "http://127.0.0.1:8081"))
    End Function

    Public Shared Function Manager() As Site
        Return New Site(If(Environment.GetEnvironmentVariable("MANAGER_URL"), "http://127.0.0.1:8082"))
    End Function

    Public Function [Get](path As String) As String
        Return Send(Client.GetAsync(path).Result)
    End Function

    ''' <summary>Posts the form fields given as name, value, name, value...; a name may repeat.</summary>
    Public Function Post(path As String, ParamArray fields() As String) As String
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Send(Client.PostAsync(path, New FormUrlEncodedContent(pairs)).Result)
    End Function

    Public Function Bytes(path As String) As Byte()
        Dim response = Client.GetAsync(path).Result
        Status = response.StatusCode
        Return response.Content.ReadAsByteArrayAsync().Result
    End Function

    ''' <summary>Logs on to the back office and returns the page it ends on.</summary>
    Public Function LogOn(operatorId As String, password As String) As String
        Return Post("/Account/LogOn", "operator_id", operatorId, "password", password)
    End Function

    Private Function Send(response As HttpResponseMessage) As String
        Status = response.StatusCode
        Url = response.RequestMessage.RequestUri.AbsolutePath
        Return response.Content.ReadAsStringAsync().Result
    End Function
End Class

''' <summary>The database behind the SQL Server stand-in, read and prepared directly.</summary>
Public Module Db
    Private Function Open() As NpgsqlConnection
        Dim connection As New NpgsqlConnection("Host=127.0.0.1;Port=5432;Database=WebForm;Username=webform;Password=wfpass01")
        connection.Open()
        Return connection
    End Function

    ''' <summary>Runs sql with the values as $1, $2...; returns the first column of the first row.</summary>
    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using connection = Open(), command As New NpgsqlCommand(sql, connection)
            For Each value In values
                command.Parameters.Add(New NpgsqlParameter With {.Value = value})
            Next
            Return command.ExecuteScalar()
        End Using
    End Function
End Module
