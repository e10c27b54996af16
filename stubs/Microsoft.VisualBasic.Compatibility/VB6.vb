' Stand-in for Microsoft.VisualBasic.Compatibility.VB6, which is not on this machine and no package
' registry serves: only the members frmTCFinger calls. PictureBoxArray keeps picture boxes by
' index as a VB6 control array did; the twips conversions assume 96 dots per inch.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        Private Const TWIPS_PER_PIXEL As Double = 1440 / 96

        Public Function TwipsToPixelsX(ByVal dTwips As Double) As Double
            Return dTwips / TWIPS_PER_PIXEL
        End Function

        Public Function TwipsToPixelsY(ByVal dTwips As Double) As Double
            Return dTwips / TWIPS_PER_PIXEL
        End Function
    End Module

    Public Class PictureBoxArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly m_oItems As New Dictionary(Of Short, PictureBox)

        Public Sub New(ByVal oContainer As IContainer)
            oContainer.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal oPicture As PictureBox, ByVal nIndex As Short)
            m_oItems(nIndex) = oPicture
        End Sub

        Public ReadOnly Property Item(ByVal nIndex As Short) As PictureBox
            Get
                Return m_oItems(nIndex)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
