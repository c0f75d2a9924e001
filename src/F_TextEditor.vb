' Exposes an editing form's text box and button state as properties, reading and writing the
' controls directly instead of keeping separate fields.
Imports System.Windows.Forms
Public Class F_TextEditor

    Public Property TextContent As String
        Get
            Return txt_EditText.Text
        End Get
        Set(value As String)
            txt_EditText.Text = value
        End Set
    End Property

    Public Property showCancel As Boolean
        Get
            Return cmdCancel.Visible
        End Get
        Set(value As Boolean)
            cmdCancel.Visible = value
        End Set
    End Property

    Public Property showOK As Boolean
        Get
            Return cmdOK.Visible
        End Get
        Set(value As Boolean)
            cmdOK.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The getter compares only font names, so a differing size or style still reads True. The
    ''' setter copies the Font object of one of the two sample controls.
    ''' </summary>
    Public Property FixedSpaceFont As Boolean
        Get
            Return (txt_EditText.Font.Name = TXT_FixedSpaceFont.Font.Name)
        End Get
        Set(value As Boolean)
            If value Then
                txt_EditText.Font = TXT_FixedSpaceFont.Font
            Else
                txt_EditText.Font = TXT_DefaultFont.Font
            End If
        End Set
    End Property

End Class
