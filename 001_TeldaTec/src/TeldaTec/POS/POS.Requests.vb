Imports TeldaTec.Providers

Namespace TeldaTec.POS

    ' The card services' requests. Their addresses are hidden values (the endpoints the constructor
    ' stores) or not in these sources at all, and so are their formats: each job stops where its
    ' request is made.
    Partial Public Class MellonGroupPOS

        ''' <summary>
        ''' Two card-terminal classes, MellonGroupPOS and VivaWalletPOS, get private request
        ''' methods, and every one of them throws the exception returned by
        ''' ProviderSettings.NotInSources, passing a short description of its request. None of them
        ''' returns a value or reads its arguments. So a caller that reaches any request gets that
        ''' exception instead of an API key, terminal list, transaction status or reply string. The
        ''' MellonGroupPOS methods all take an nsp integer, and all but requestApiKey also take an
        ''' API key or POS code.
        ''' </summary>
        Private Function requestApiKey(ByVal nsp As Integer) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's API key request")
        End Function

        Private Function requestNewApiKey(ByVal APIKey As String, ByVal nsp As Integer) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's new API key request")
        End Function

        Private Function CreateAPIKeyMethod(ByVal posCode As String, ByVal nsp As Integer) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's terminal API key request")
        End Function

        Private Function getTerminalListSignature(ByVal APIKey As String, ByVal nsp As Integer) As List(Of POSTerminal)
            Throw ProviderSettings.NotInSources("The card service's terminal list request")
        End Function

        ''' <summary>
        ''' The transaction and terminal ID are never read before the throw, so the caller gets the
        ''' same exception for any terminal or amount.
        ''' </summary>
        Private Function sendTransactionSignature(ByVal APIKey As String, ByVal terminalID As String, ByVal transaction As posTransaction, ByVal nsp As Integer) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's transaction request")
        End Function

        Private Function getTransactionIntentStatusSignature(ByVal APIKey As String, ByVal successfulOnly As Boolean, ByVal CustomerReference As String, ByVal nsp As Integer) As List(Of transaction)
            Throw ProviderSettings.NotInSources("The card service's transaction status request")
        End Function

        ''' <summary>
        ''' Cancelling throws before it uses its identifiers, so a caller cannot rely on this method
        ''' to stop a pending transaction.
        ''' </summary>
        Private Function cancelTransaction(ByVal APIKey As String, ByVal posID As String, ByVal transactionId As String, ByVal nsp As Integer) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's cancel request")
        End Function

    End Class

    Partial Public Class VivaWalletPOS

        ''' <summary>
        ''' These methods take a test Boolean where the MellonGroupPOS ones take nsp. Each throws
        ''' before reading it, so test calls and live calls fail the same way.
        ''' </summary>
        Private Function RequestTerminals(ByVal test As Boolean) As List(Of POSTerminals)
            Throw ProviderSettings.NotInSources("The card service's terminal list request")
        End Function

        Private Function SendSale(ByVal sale As Transaction, ByVal test As Boolean) As String
            Throw ProviderSettings.NotInSources("The card service's sale request")
        End Function

        Private Function SendRefund(ByVal refund As RefundTransaction, ByVal test As Boolean) As String
            Throw ProviderSettings.NotInSources("The card service's refund request")
        End Function

        Private Function RequestTransactionDetails(ByVal sessionID As String, ByVal test As Boolean) As Dictionary(Of String, String)
            Throw ProviderSettings.NotInSources("The card service's session request")
        End Function

        Private Function PostAbort(ByVal sessionID As String, ByVal cashRegisterId As String, ByVal test As Boolean) As String
            Throw ProviderSettings.NotInSources("The card service's abort request")
        End Function

    End Class

End Namespace
