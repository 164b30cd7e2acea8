''' <summary>
''' Kolumna tekstowa WelnonexDataGrid: pole edycji z maską i formatem (Formatowanie, wejście
''' i wyjście z komórki obsługuje WelnonexDataGrid) oraz szerokość dopasowywana przez
''' DopasujKolumny, gdy AutomatycznaSzerokosc jest inna niż JakWProjekcie.
''' </summary>
Public Class WelnonexDataGridTextBoxColumn
    Inherits DataGridTextBoxColumn
    Private formatowanie_ As Maskownica
    Private auto_szerokosc As AutomatycznaSzerokoscEnum = AutomatycznaSzerokoscEnum.JakWProjekcie
    Private szer_wzgl As Single = -1

    Public Sub New()
        formatowanie_ = New Maskownica(MyBase.TextBox)
    End Sub

    <System.ComponentModel.Category("Formatowanie"), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Formatowanie() As Maskownica
        Get
            Return formatowanie_
        End Get
    End Property

    <System.ComponentModel.Category("Formatowanie"), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Maska() As String
        Get
            Return formatowanie_.Maska
        End Get
        Set(ByVal Value As String)
            formatowanie_.Maska = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(AutomatycznaSzerokoscEnum.JakWProjekcie)> _
    Public Property AutomatycznaSzerokosc() As AutomatycznaSzerokoscEnum
        Get
            Return auto_szerokosc
        End Get
        Set(ByVal Value As AutomatycznaSzerokoscEnum)
            auto_szerokosc = Value
        End Set
    End Property

    ''' <summary>Procent wolnej szerokości siatki; 0 - kolumna dopełniająca (Kontrolki.DopasujKolumny).</summary>
    <System.ComponentModel.DefaultValue(-1.0F)> _
    Public Property SzerokoscWzgledna() As Single
        Get
            Return szer_wzgl
        End Get
        Set(ByVal Value As Single)
            szer_wzgl = Value
        End Set
    End Property
End Class
