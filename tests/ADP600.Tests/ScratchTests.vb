Imports Xunit
Imports ADP600
<Collection("database")>
Public Class ScratchTests
    Implements IClassFixture(Of InstrumentFixture)
    Public Sub New(ByVal fixture As InstrumentFixture)
    End Sub
    <Fact>
    Public Sub Nothing1()
    End Sub
End Class
