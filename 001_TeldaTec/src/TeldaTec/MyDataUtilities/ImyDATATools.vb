Namespace TeldaTec.MyDataUtilities
''' <summary>
''' The invoice-type list that myDATATools offers its callers.
''' </summary>
Public Interface ImyDATATools
    Function getInvoiceType(Optional English As Boolean = False) As Dictionary(Of String, Object)
End Interface

Partial Public Class myDATATools
    Implements ImyDATATools
End Class
End Namespace
