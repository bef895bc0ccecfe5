' Stand-in for the host's J2 framework: the form, controls and dialogues that the plug-in's forms
' use, as plain Windows Forms controls. Not the real library.
Namespace J2

    Public Class User
        <Flags()>
        Public Enum UserLevelFlag
            boolBrowse = 1
            boolEdit = 2
            boolData = 4
            boolAdministrator = 8
            Support = 16
        End Enum
    End Class

    Public Class myBaseForm
        Inherits Form

        Public Enum enumFormSecurityLevel
            None
            NoSecurity
        End Enum

        Public Property SecurityLevel As enumFormSecurityLevel
        Public Property UserLevel As User.UserLevelFlag
    End Class

    Public Class myButton
        Inherits Button
    End Class

    Public Class myCommonButton
        Inherits Button

        Public Enum enumCommonButtons
            btnCancelNoShortcutNoKey
            btnDone
        End Enum

        Private _CommonButtonText As enumCommonButtons
        Public Property CommonButtonText As enumCommonButtons
            Get
                Return _CommonButtonText
            End Get
            Set(value As enumCommonButtons)
                _CommonButtonText = value
                Text = If(value = enumCommonButtons.btnDone, "Done", "Cancel")
            End Set
        End Property
    End Class

    Public Class myLabel
        Inherits Label
    End Class

    ''' <summary>Opens the folder or address in LinkData when clicked.</summary>
    Public Class myLinkLabel
        Inherits LinkLabel

        Protected Overrides Sub OnLinkClicked(e As LinkLabelLinkClickedEventArgs)
            MyBase.OnLinkClicked(e)
            Try
                Process.Start(CStr(e.Link.LinkData))
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Sub
    End Class

    Public Class myProgressBar
        Inherits ProgressBar
    End Class

    Public Class myDateTimePicker
        Inherits DateTimePicker

        Public Class clsTextType
            Public Property RegExOnLine As String
            Public Property Type As String
        End Class

        Public Sub New()
            Format = DateTimePickerFormat.Short
        End Sub

        Public Property DefaultTS As TimeSpan
        Public Property ScrollBars As ScrollBars
        Public ReadOnly Property TextType As New clsTextType
    End Class

End Namespace

Namespace J2.J2Dialogue
    Public Enum DialogueIcon
        Information
        Warning
        [Error]
    End Enum

    Public Enum DialogueButtons
        OK
    End Enum

    Public Class myDialogueMessage
        Public Property MessageText As String = ""
        Public Property Icon As DialogueIcon = DialogueIcon.Information
        Public Property Buttons As DialogueButtons = DialogueButtons.OK
        Public ReadOnly Property MessageObjects As New List(Of Control)
    End Class

    ''' <summary>Small modal message forms; each also writes its text to the console.</summary>
    Public Module modDialogues
        Public Function ErrorMsg(Message As String, Caption As String, Owner As IWin32Window, Icon As DialogueIcon) As DialogResult
            Return GenDialogue(New myDialogueMessage With {.MessageText = Message, .Icon = Icon}, Caption, Owner)
        End Function

        Public Function WarningMsg(Message As String, Caption As String, Owner As IWin32Window, Icon As DialogueIcon) As DialogResult
            Return GenDialogue(New myDialogueMessage With {.MessageText = Message, .Icon = Icon}, Caption, Owner)
        End Function

        Public Function GenDialogue(oMessage As myDialogueMessage, Optional Caption As String = "", Optional Owner As IWin32Window = Nothing) As DialogResult
            Console.WriteLine("{0}: {1}", oMessage.Icon, oMessage.MessageText)
            Using oForm As New Form With {.Text = If(Caption = "", oMessage.Icon.ToString, Caption), .AutoSize = True,
                                         .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen}
                Dim oPanel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Dock = DockStyle.Fill}
                oPanel.Controls.Add(New Label With {.Text = oMessage.MessageText, .AutoSize = True})
                For Each oControl As Control In oMessage.MessageObjects
                    oPanel.Controls.Add(oControl)
                Next
                Dim oOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                oPanel.Controls.Add(oOK)
                oForm.Controls.Add(oPanel)
                oForm.AcceptButton = oOK
                Return oForm.ShowDialog(Owner)
            End Using
        End Function
    End Module
End Namespace
