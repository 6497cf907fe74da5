Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>The jobs of the rate tables kept per reference, borrower and claim (see IRScreenTests).</summary>
Public Class FRWprdIRDetlTests
    Inherits IRScreenTests

    Protected Overrides ReadOnly Property Hdr As String = "Ref_tFRWPrdIRHdr"
    Protected Overrides ReadOnly Property KeyCells As String = "<RefID>R1</RefID><BorrwID>B1</BorrwID><ClaimNo>C1</ClaimNo>"

    Protected Overrides Function NewOM() As Object
        Return New OM_FRWprdIRDetl
    End Function
End Class
