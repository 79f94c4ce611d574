Namespace solveRen
    Partial Public Class RequestCommand

        Public Function VerifyOTP(ByVal Param As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function ViewCustomerCreditByStock(ByVal Param As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function ViewOrderByOrderNo(ByVal Param As String) As String
            Throw New NotImplementedException()
        End Function

    End Class
End Namespace
