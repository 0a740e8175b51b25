Imports System.Xml

Namespace ProfilerData
    Public Class clsProfile
        Public ID As String
        Public ID_Base As String
        Public ID_Type As String
        Public Title As String
        Public CollectionNumber As Integer
        Public CollectionType As String
        Public Discs As New List(Of clsDisc)

        ''' <summary>
        ''' Fills the profile from one DVD element of the export.
        ''' </summary>
        Public Sub New(DVD As XmlNode)
            ID = GetText(DVD, "ID")
            ID_Base = GetText(DVD, "ID_Base")
            ID_Type = GetText(DVD, "ID_Type")
            Title = GetText(DVD, "Title")
            ' Profiles that are not owned have an empty CollectionNumber, which gives 0.
            Integer.TryParse(GetText(DVD, "CollectionNumber"), CollectionNumber)
            CollectionType = GetText(DVD, "CollectionType")
            For Each objDisc As XmlNode In DVD.SelectNodes("Discs/Disc")
                Discs.Add(New clsDisc With {.DiscIdSideA = GetText(objDisc, "DiscIDSideA"),
                                            .DiscIdSideB = GetText(objDisc, "DiscIDSideB")})
            Next
        End Sub

        ' A missing element gives String.Empty, never Nothing.
        Private Shared Function GetText(Node As XmlNode, Name As String) As String
            Dim objChild As XmlNode = Node(Name)
            Return If(objChild Is Nothing, String.Empty, objChild.InnerText)
        End Function
    End Class

    Public Class clsDisc
        Public DiscIdSideA As String
        Public DiscIdSideB As String
    End Class
End Namespace
