' What the tests share: calls to the started service over HTTP, as a client makes them, and rows put into its databases.
Imports System.Net.Http
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Client

    Private ReadOnly Http As New HttpClient() With {.BaseAddress = New Uri("http://127.0.0.1:8080/"), .Timeout = TimeSpan.FromSeconds(120)}

    ''' <summary>Posts a JSON body to a web method of Service.asmx and returns its "d" answer.</summary>
    Public Function CallMethod(ByVal method As String, ByVal body As Object) As String
        Dim content As New StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Http.PostAsync("Service.asmx/" & method, content).Result
        Dim text As String = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, text)
        Return JObject.Parse(text)("d").ToString()
    End Function

    Public Function ReturnValue(ByVal cmd As String, Optional ByVal param As String = "", Optional ByVal key As String = "test-key") As String
        Return CallMethod("ReturnValue", New With {.Key = key, .Cmd = cmd, .Param = param})
    End Function

    Public Function Html5ReturnValue(ByVal userId As String, ByVal sessionWebId As String, ByVal cmd As String, Optional ByVal param As String = "", Optional ByVal key As String = "test-key") As String
        Return CallMethod("Html5ReturnValue", New With {.strUserId = userId, .strSessionWebId = sessionWebId, .strKeyAuth = key, .strCmd = cmd, .strParam = param})
    End Function

    ''' <summary>Runs SQL on one of the service's databases; @p0, @p1, ... take the values.</summary>
    Public Sub Sql(ByVal database As String, ByVal text As String, ParamArray values() As Object)
        Using con As New MySqlConnection("Server=127.0.0.1;Uid=app;Pwd=app;Database=" & database)
            con.Open()
            Using cmd As New MySqlCommand(text, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
