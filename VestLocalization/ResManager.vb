''' <summary>
''' The program's text store. Every string the plug-ins show comes from Strings.resx (embedded as
''' VestLocalization.Strings), looked up under the current UI culture.
''' Form texts are keyed by the form's (or user control's) Name, control texts by
''' FormName.ControlName and tool tips by FormName.ControlName.ToolTip.
''' </summary>
Public Class ResManager
    Private Shared ReadOnly Store As New Resources.ResourceManager("VestLocalization.Strings", GetType(ResManager).Assembly)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The text for key in the current UI culture. A key the store lacks comes back as itself,
    ''' so a missing string shows up on screen instead of an empty caption.
    ''' </summary>
    Public Function GetString(ByVal key As String) As String
        Dim text As String = Lookup(key)
        If text Is Nothing Then Return key
        Return text
    End Function

    ''' <summary>
    ''' The culture the strings are shown in (the thread's UI culture).
    ''' </summary>
    Public Function GetCurrentCulture() As CultureInfo
        Return Threading.Thread.CurrentThread.CurrentUICulture
    End Function

    ''' <summary>
    ''' The English culture, for case changes and comparisons that must not depend on the
    ''' user's language.
    ''' </summary>
    Public Function GetEnCurrentCulture() As CultureInfo
        Return CultureInfo.GetCultureInfo("en-US")
    End Function

    ''' <summary>
    ''' Sets the text of each control in controls, and of the controls inside them, from the
    ''' string for OwnerName.ControlName; formText (the caption of the form owning the
    ''' collection) becomes the string for OwnerName. Controls and captions without a string keep
    ''' the text they have.
    ''' </summary>
    Public Sub UpdateFromResourceFile(ByVal controls As Control.ControlCollection, ByRef formText As String)
        If controls Is Nothing Then Return
        Dim ownerName As String = OwnerNameOf(controls)
        Dim caption As String = Lookup(ownerName)
        If caption IsNot Nothing Then formText = caption
        UpdateTexts(controls, ownerName)
    End Sub

    ''' <summary>
    ''' Sets the tool tip of each control in controls, and of the controls inside them, from the
    ''' string for OwnerName.ControlName.ToolTip, where the store has one.
    ''' </summary>
    Public Sub UpdateToolTipFromResourseFile(ByVal controls As Control.ControlCollection, ByVal toolTip As ToolTip)
        If controls Is Nothing OrElse toolTip Is Nothing Then Return
        UpdateToolTips(controls, OwnerNameOf(controls), toolTip)
    End Sub

    Private Sub UpdateTexts(ByVal controls As Control.ControlCollection, ByVal ownerName As String)
        For Each ctrl As Control In controls
            Dim text As String = Lookup(ownerName & "." & ctrl.Name)
            If text IsNot Nothing Then ctrl.Text = text
            If ctrl.HasChildren Then UpdateTexts(ctrl.Controls, ownerName)
        Next
    End Sub

    Private Sub UpdateToolTips(ByVal controls As Control.ControlCollection, ByVal ownerName As String, ByVal toolTip As ToolTip)
        For Each ctrl As Control In controls
            Dim text As String = Lookup(ownerName & "." & ctrl.Name & ".ToolTip")
            If text IsNot Nothing Then toolTip.SetToolTip(ctrl, text)
            If ctrl.HasChildren Then UpdateToolTips(ctrl.Controls, ownerName, toolTip)
        Next
    End Sub

    Private Shared Function OwnerNameOf(ByVal controls As Control.ControlCollection) As String
        If controls.Owner Is Nothing Then Return String.Empty
        Return controls.Owner.Name
    End Function

    Private Function Lookup(ByVal key As String) As String
        If String.IsNullOrEmpty(key) Then Return Nothing
        Return Store.GetString(key, GetCurrentCulture())
    End Function
End Class
