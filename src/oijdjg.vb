''' <summary>
''' Borderless license dialog with no caption bar or close box, so its two buttons are the visible
''' way to dismiss it.
''' </summary>
Public Class oijdjg

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' Agreeing only closes this dialog. No acceptance is stored here, so the dialog keeps no
        ' record of the choice.
        Me.Close()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ' Disagreeing closes this dialog and then GARVEVEL_APP, so neither window is left open. The
        ' main window's close is posted, as a window does not close while a modal dialog is over it.
        GARVEVEL_APP.BeginInvoke(New MethodInvoker(AddressOf GARVEVEL_APP.Close))
        Me.Close()

    End Sub

    ''' <summary>
    ''' Shown fires once, after the form is first displayed.
    ''' </summary>
    Private Sub Form_MSG_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' This replaces the label text loaded from the form resources in InitializeComponent, so
        ' edits to the designer text never appear. The rows stay fixed-width to keep the frame
        ' aligned in Lucida Console, and the blank framed rows near the bottom lie under the
        ' buttons at y = 323.
        ghf.Text = "*******************************************************************************" & vbCrLf &
            "*******************************************************************************" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**    MAV (MICRO ALTIMETER VEGA)                                             **" & vbCrLf &
            "**    Copyright (C) <2021>  <JOHN Q. SAMPLE>                                 **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**    !!! FREE FOR NONPROFIT USE ONLY !!!                                    **" & vbCrLf &
            "**    !!! COMMERCIAL USAGE IS STRICTLY PROHIBITED !!!                        **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**    This software and hardware are free: you can redistribute them and/or  **" & vbCrLf &
            "**    modify them under the terms of the GNU General Public License as       **" & vbCrLf &
            "**    published by the Free Software Foundation, either version 3 of the     **" & vbCrLf &
            "**    License, or (at your option) any later version.                        **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**    This program and hardware are distributed in the hope that they will   **" & vbCrLf &
            "**    be useful, but WITHOUT ANY WARRANTY; without even the implied warranty **" & vbCrLf &
            "**    of MERCHANTABILITY or FITNESS FOR A PARTICULAR PURPOSE. See the        **" & vbCrLf &
            "**    GNU General Public License for more details.                           **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**    You should have received a copy of the GNU General Public License      **" & vbCrLf &
            "**    along with this program.  If not, see < http://www.gnu.org/licenses/ > **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "** JOHN Q. SAMPLE                                                            **" & vbCrLf &
            "** jqs@app.example                                                           **" & vbCrLf &
            "** www.model.example                                                         **" & vbCrLf &
            "** www.blog.model.example                                                    **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "*******************************************************************************" & vbCrLf &
            "*******************************************************************************" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "**                                                                           **" & vbCrLf &
            "*******************************************************************************" & vbCrLf &
            "*******************************************************************************" & vbNullChar
    End Sub
End Class
