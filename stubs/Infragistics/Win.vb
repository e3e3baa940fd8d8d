' Stand-in for Infragistics: the shared appearance types and the Misc controls, on Windows Forms.
Namespace Infragistics.Win
    Public Enum TextRenderingMode
        GDI
        GDIPlus
    End Enum

    ' Default is the alignment of an appearance that none was given.
    Public Enum HAlign
        [Default]
        Right
    End Enum

    Public Class Appearance
        Public Property Image As Object
        Public Property TextHAlign As HAlign
    End Class

    Public Class AppearanceHolder
        Public ReadOnly Property Appearance As New Appearance
    End Class
End Namespace

Namespace Infragistics.Win.Misc
    Public Class UltraGroupBox
        Inherits GroupBox
        Implements System.ComponentModel.ISupportInitialize

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            ResumeLayout(False)
        End Sub
    End Class

    Public Class UltraLabel
        Inherits Label

        ' GDI draws with TextRenderer, GDIPlus with Graphics.DrawString.
        Public Property TextRenderingMode As TextRenderingMode
            Get
                Return If(UseCompatibleTextRendering, TextRenderingMode.GDIPlus, TextRenderingMode.GDI)
            End Get
            Set(value As TextRenderingMode)
                UseCompatibleTextRendering = (value = TextRenderingMode.GDIPlus)
            End Set
        End Property
    End Class
End Namespace
