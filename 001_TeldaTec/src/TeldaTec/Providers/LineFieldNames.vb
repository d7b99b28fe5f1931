Namespace TeldaTec.MyDataXmlManager

    ''' <summary>
    ''' Names of the fields of an invoice line in the provider's JSON (ProvValnelix.InvoiceLines):
    ''' each is its own name without the leading "x".
    ''' </summary>
    Friend Module LineFieldNames
        Friend Const xNumber As String = "Number"
        Friend Const xlineCommentsF As String = "lineCommentsF"
        Friend Const xamount As String = "amount"
        Friend Const xunit As String = "unit"
        Friend Const xvatCategory As String = "vatCategory"
        Friend Const xcurrencyCode As String = "currencyCode"
        Friend Const xofValue As String = "ofValue"
        Friend Const xclass As String = "class"
        Friend Const xlineInfo As String = "lineInfo"
        Friend Const xlineInfoName As String = "lineInfoName"
        Friend Const xlineInfoName2 As String = "lineInfoName2"
        Friend Const xcode As String = "code"
        Friend Const xvatClass As String = "vatClass"
        Friend Const xsunct As String = "sunct"
        Friend Const xsunct1 As String = "sunct1"
        Friend Const xclassification As String = "classification"
        Friend Const xsums As String = "sums"
        Friend Const xamntUnit As String = "amntUnit"
        Friend Const xarrLines As String = "arrLines"
    End Module

End Namespace
