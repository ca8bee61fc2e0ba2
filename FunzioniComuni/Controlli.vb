''' <summary>
''' One row of a form's grid: it grows and shrinks to hold its children, whose rows start again
''' at 1.
''' </summary>
Public Class MyPanel
    Inherits Panel

    Public PosizioneRiga As Integer

    Public Sub New()
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub
End Class

''' <summary>
''' Takes its text from DescrizioniInLingua(IndiceDescrizione) and sizes itself to it.
''' </summary>
Public Class MyLabel
    Inherits Label

    Public IndiceDescrizione As Integer
    Public PosizioneRiga As Integer
    Public PosizioneColonna As Integer

    Public Sub New()
        Me.AutoSize = True
    End Sub

    ''' <summary>
    ''' Turned off, it gives the label back its size from before it sized itself to its text, as
    ''' Windows Forms does and Mono does not.
    ''' </summary>
    Public Overrides Property AutoSize As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(ByVal value As Boolean)
            MyBase.AutoSize = value
            If Not value Then Me.Size = Me.DefaultSize
        End Set
    End Property
End Class

''' <summary>
''' A non-zero IndiceMsg marks a mandatory field and names the message shown when it is blank.
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Public PosizioneRiga As Integer
    Public PosizioneColonna As Integer
    Public IndiceMsg As Integer

    ''' <summary>
    ''' Limits typed input to Lunghezza characters.
    ''' </summary>
    Public Sub Definisci_MaxLenght(ByVal Lunghezza As Integer)
        Me.MaxLength = Lunghezza
    End Sub
End Class

Public Class MyNumericBox
    Inherits TextBox
End Class

''' <summary>
''' Opens its LinkData when clicked; when that fails the user is shown MsgConnessione and the
''' address.
''' </summary>
Public Class MyLinkLabel
    Inherits LinkLabel

    Public MsgConnessione As String

    Public Sub New()
        Me.AutoSize = True
    End Sub

    Protected Overrides Sub OnLinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
        MyBase.OnLinkClicked(e)
        Dim Indirizzo As String = CStr(e.Link.LinkData)
        Try
            Process.Start(Indirizzo)
        Catch ex As Exception
            MessageBox.Show(MsgConnessione & Environment.NewLine & Indirizzo, Me.FindForm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub
End Class

''' <summary>
''' Takes its text from DescrizioniInLingua(IndiceDescrizione) and sizes itself to hold its
''' image with the text below it.
''' </summary>
Public Class MyButton
    Inherits Button

    Public IndiceDescrizione As Integer

    Public Sub New()
        Me.AutoSize = True
        Me.TextImageRelation = TextImageRelation.ImageAboveText
    End Sub
End Class

Public Class MyToolBar
    Inherits ToolBar

    Public Sub New()
        Me.ShowToolTips = True
    End Sub
End Class

''' <summary>
''' Takes its ToolTipText from DescrizioniInLingua(IndiceDescrizione).
''' </summary>
Public Class MyToolBarButton
    Inherits ToolBarButton

    Public IndiceDescrizione As Integer
End Class
