' Stand-in for the third-party skinning component SkinSoft.VisualStyler, which can't be had here.
' It holds only the members that XeroCustList's Form1 uses, draws nothing and checks no licence:
' the form keeps its plain look.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace SkinSoft.VisualStyler
    Public Class VisualStyler
        Inherits Component
        Implements ISupportInitialize

        Public Property HostForm As Form
        Public Property License As Licensing.VisualStylerLicense

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Sub LoadVisualStyle(source As Object, styleName As String)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace SkinSoft.VisualStyler.Licensing
    Public Class VisualStylerLicense
    End Class
End Namespace
