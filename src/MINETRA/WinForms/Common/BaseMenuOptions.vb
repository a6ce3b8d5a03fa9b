Namespace MINETRA.WinForms.Common
    ''' <summary>A menu option named by its key, run with an optional parent window and parameters.</summary>
    Public MustInherit Class BaseMenuOptions
        Protected m_OptionKeys As String

        Public Sub New(ByVal MenuOptionKeys As String)
            m_OptionKeys = MenuOptionKeys
        End Sub

        ' With a parent (an MDI container), screens open inside it.
        Public Property ParentForm As Form
        Public ReadOnly Property ParameterList As New List(Of String)

        Public MustOverride Sub PerformOption()
    End Class
End Namespace
