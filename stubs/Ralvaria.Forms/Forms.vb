' Stand-in for the maker's Ralvaria.Forms library: list and combo box items that carry an id
' (ItemWithID travels over WCF, so it is a data contract) and turning image bytes into an Image.
Namespace Ralvaria.Forms

    ''' <summary>A text with a whole-number id; shows as its text.</summary>
    <DataContract()>
    Public Class ItemWithID
        <DataMember()> Public Property Text As String = ""
        <DataMember()> Public Property ID As Integer = -1

        ''' <summary>sID is the id as text (callers pass database ids that way); -1 when it is no number.</summary>
        Public Sub New(sText As String, sID As String)
            Text = If(sText, "")
            Dim iID As Integer
            If Integer.TryParse(If(sID, "").Trim(), iID) Then ID = iID Else ID = -1
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>A list item with a text and an id kept as given; shows as its text.</summary>
    Public Class ListItemWithID
        Public Property Text As String = ""
        Public Property ID As String = ""

        Public Sub New(sText As String, sID As String)
            Text = If(sText, "")
            ID = If(sID, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Module modImageProcessing
        ''' <summary>The image encoded in the bytes (PNG, JPEG, BMP...); Nothing for no bytes.</summary>
        Public Function ByteArray2Image(baData As Byte()) As Image
            If baData Is Nothing OrElse baData.Length = 0 Then Return Nothing
            ' The stream must stay open for the image's lifetime, so it is not disposed here.
            Return Image.FromStream(New MemoryStream(baData))
        End Function
    End Module

End Namespace
