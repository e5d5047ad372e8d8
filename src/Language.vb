' Loads ID-to-text pairs from the root Language element of an XML file into an array, then answers
' lookups by ID with a fallback default. The constructor fills the table once and Translate only
' reads it. A missing file, a missing root or a load error leaves the table empty, so every lookup
' returns its default.
#Region "Imports"
Imports System.Windows.Forms
Imports System.Xml

#End Region

Friend Class Language
#Region "Private Fields"
    Private arrText As LanguageText() = New LanguageText() {}

#End Region ' Private Fields

#Region "Constructors"
    Friend Sub New(ByVal sLanguageFile As String)
        Try

            arrText = New LanguageText() {}
            If Not IO.File.Exists(sLanguageFile) Then Return

            Dim arrTemp As LanguageText()
            Dim iCount As Integer
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(sLanguageFile)
            Dim xnLanguage As XmlNode = xmlDoc.SelectSingleNode("Language")
            If xnLanguage Is Nothing Then Return
            ' Sized for every child, comments included; the array is trimmed later to the entries
            ' kept.
            ReDim arrTemp(xnLanguage.ChildNodes.Count - 1)

            iCount = 0
            Dim xnText As XmlNode = xnLanguage.FirstChild
            While Not xnText Is Nothing
                ' Only nodes with both ID and Text attributes are stored; others are skipped
                ' without advancing iCount.
                If (xnText.Name <> "#comment") AndAlso (Not xnText.Attributes("ID") Is Nothing) AndAlso (Not xnText.Attributes("Text") Is Nothing) Then
                    Dim sID As String = xnText.Attributes("ID").Value
                    Dim sText As String = xnText.Attributes("Text").Value
                    arrTemp(iCount) = New LanguageText(sID, sText)
                    iCount += 1
                End If
                xnText = xnText.NextSibling
            End While

            ' When nothing was kept, iCount is 0 and this gives an empty array.
            ReDim arrText(iCount - 1)
            Array.Copy(arrTemp, arrText, iCount)


        Catch
            ReDim arrText(-1)
        End Try
    End Sub

#End Region ' Constructors

#Region "Methods"
    Friend Function Translate(ByVal sID As String, ByVal sDefault As String) As String
        For iIndex As Integer = 0 To arrText.Length - 1
            ' This compares references, not contents. A match needs the caller's string to be the
            ' same interned instance, such as a string literal. When IDs repeat, the first one
            ' wins.
            If sID Is arrText(iIndex).ID Then
                Return arrText(iIndex).Text
            End If
        Next
        Return sDefault

    End Function

#End Region ' Methods

#Region "Classes"
    Private Class LanguageText
#Region "Constructors"
        Protected Friend Sub New(ByVal sID As String, ByVal sText As String)
            ' Interning makes equal IDs share one instance, which the reference check in Translate
            ' relies on.
            ID = String.Intern(sID)
            Text = sText
        End Sub

#End Region ' Constructors

#Region "Fields"
        Protected Friend ReadOnly ID As String
        Protected Friend ReadOnly Text As String

#End Region ' Fields

    End Class

#End Region ' Classes

End Class
