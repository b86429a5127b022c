Imports System.Drawing
Imports Xunit

Public Class ResourceStoreTests
    <Fact>
    Public Sub GetIconReturnsThePlaceholder()
        Assert.Equal(New Size(16, 16), ResourceStore.GetIcon().Size)
    End Sub
End Class
