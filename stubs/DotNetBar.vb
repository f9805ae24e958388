' Stand-in for DevComponents' DotNetBar, written from this program's callers, with only the members they call.
Namespace DevComponents.DotNetBar

  Public Enum eStyleBorderType
    None
    Solid
  End Enum

  Public Enum eStyleTextAlignment
    Near
    Center
    Far
  End Enum

  ''' <summary>
  ''' Border and text alignment of its control; setting them updates the control.
  ''' </summary>
  Public Class ElementStyle
    Private ReadOnly _Applica As Action
    Private _Border As eStyleBorderType
    Private _TextAlignment As eStyleTextAlignment

    Friend Sub New(Border As eStyleBorderType, Applica As Action)
      _Border = Border
      _Applica = Applica
    End Sub

    Public Property Border As eStyleBorderType
      Get
        Return _Border
      End Get
      Set(value As eStyleBorderType)
        _Border = value
        _Applica()
      End Set
    End Property

    Public Property TextAlignment As eStyleTextAlignment
      Get
        Return _TextAlignment
      End Get
      Set(value As eStyleTextAlignment)
        _TextAlignment = value
        _Applica()
      End Set
    End Property

    Friend ReadOnly Property Bordo As Windows.Forms.BorderStyle
      Get
        ' Any border but Solid gives no border in this stub, since it only sets the WinForms
        ' BorderStyle; DotNetBar's ElementStyle paints its own border.
        Return If(_Border = eStyleBorderType.Solid, Windows.Forms.BorderStyle.FixedSingle, Windows.Forms.BorderStyle.None)
      End Get
    End Property
  End Class

  Public Class PanelEx
    Inherits Panel

    Public ReadOnly Property Style As ElementStyle

    Public Sub New()
      Style = New ElementStyle(eStyleBorderType.Solid, Sub() BorderStyle = Style.Bordo)
      BorderStyle = Style.Bordo
    End Sub
  End Class

  Public Class LabelX
    Inherits Label

    Public ReadOnly Property BackgroundStyle As ElementStyle

    Public Sub New()
      BackgroundStyle = New ElementStyle(eStyleBorderType.None, AddressOf Applica)
      Applica()
    End Sub

    Private Sub Applica()
      BorderStyle = BackgroundStyle.Bordo
      TextAlign = {ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight}(BackgroundStyle.TextAlignment)
    End Sub
  End Class

End Namespace
