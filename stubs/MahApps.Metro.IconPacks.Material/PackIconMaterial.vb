' Stand-in for the MahApps.Metro.IconPacks.Material package, which no registry here serves.
' It holds only what GameOn's PlayersUserControl.xaml uses: a PackIconMaterial control with a Kind
' and the four kinds named there. It draws nothing: missing art is a blank placeholder.
Imports System.Windows
Imports System.Windows.Controls

Public Enum PackIconMaterialKind
    PlusBoxOutline
    MinusBoxOutline
    SortNumericVariant
    ExportVariant
End Enum

Public Class PackIconMaterial
    Inherits Control

    Public Shared ReadOnly KindProperty As DependencyProperty =
        DependencyProperty.Register("Kind", GetType(PackIconMaterialKind), GetType(PackIconMaterial))

    Public Property Kind As PackIconMaterialKind
        Get
            Return CType(GetValue(KindProperty), PackIconMaterialKind)
        End Get
        Set(value As PackIconMaterialKind)
            SetValue(KindProperty, value)
        End Set
    End Property
End Class
