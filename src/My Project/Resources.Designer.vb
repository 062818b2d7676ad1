Namespace My.Resources

    Friend Module Resources

        Private ReadOnly resourceMan As New Global.System.Resources.ResourceManager("rateClick.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property exBankCodeNotFound() As String
            Get
                Return resourceMan.GetString("exBankCodeNotFound")
            End Get
        End Property

    End Module

End Namespace
