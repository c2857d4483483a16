' Draws a file reference as one laid-out line of text. SetData takes a CFileInfo, treats a blank
' name as no file, lays out the name or "Empty", and computes the preferred height. Rennder then
' picks the text color from the check-out state and hands drawing to the same CLineLayout. SetData
' must run before Rennder, since both read m_FileInfo and the layout that SetData fills.
Option Explicit On
Option Strict On

Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.engine
Imports IXTETO.Storage
Imports IXTETO.UI_General

Imports System.Math
Namespace UI_File


Friend Class CRenderer_File
  Inherits CRenderer

  Private m_FileInfo As CFileInfo
  Private m_layout As New CLineLayout

  Sub New()
  End Sub

  Public Overrides Function GetSingleLineStraightTextVersion() As String
    ' Matches what SetData lays out, because SetData has already turned a blank name into Nothing.
    If m_FileInfo IsNot Nothing Then
      Return m_FileInfo.m_sName
    Else
      Return "Empty"
    End If
  End Function

  ''' <summary>
  ''' Nothing or an empty name counts as no file, as in SetData; IsSame is only called when both are present.
  ''' </summary>
  Public Overrides Function IsRenderableValueTheSame(ByVal value As Object) As Boolean
    Dim fileinfo As CFileInfo = CType(value, CFileInfo)
    If fileinfo IsNot Nothing AndAlso fileinfo.m_sName = "" Then fileinfo = Nothing
    ' Two empty values compare equal, and an empty value never equals a named one.
    If fileinfo Is Nothing OrElse Me.m_FileInfo Is Nothing Then Return fileinfo Is Me.m_FileInfo
    Dim b As Boolean = fileinfo.IsSame(Me.m_FileInfo)
    Return b
  End Function

  Public Overrides Sub CalculatePreferedHeight(ByVal g As System.Drawing.Graphics, ByVal w As Integer, ByVal RenderInfo As CRenderInfo)
    ' The layout measures 20 pixels narrower than the given width, so a width of 200 lays text out
    ' in 180.
    m_layout.CalculatePreferedHeight(g, w - 20, RenderInfo)
    Me.m_iPrefferedHeight = m_layout.p_iPreferredHeight
  End Sub

  Public Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal RenderInfo As CRenderInfo)

    ' These Static locals belong to this renderer instance and are overwritten on every call.
    Static locationExLM As New System.Drawing.Point

    locationExLM.X = location.X
    locationExLM.Y = location.Y

    Static sizeExLM As New System.Drawing.Size
    sizeExLM.Width = size.Width : sizeExLM.Height = size.Height

    Static rectfull As New System.Drawing.Rectangle
    rectfull.Size = size
    rectfull.X = location.X : rectfull.Y = location.Y

    Static brushHilite As New System.Drawing.SolidBrush(System.Drawing.Color.Violet)

    If m_FileInfo IsNot Nothing Then
      ' Text is green for a check-out to the local user and dark red for one held by another user.
      ' It is black when the file is not checked out or is empty.
      If m_FileInfo.m_idCheckOutTo <> -1 Then
        If m_FileInfo.m_bCheckOutToLocalUser Then
          RenderInfo.p_ForeColor = System.Drawing.Color.FromArgb(0, 150, 0)
        Else
          RenderInfo.p_ForeColor = System.Drawing.Color.FromArgb(150, 0, 0)
        End If
      Else
        RenderInfo.p_ForeColor = System.Drawing.Color.Black
      End If
    Else
      RenderInfo.p_ForeColor = System.Drawing.Color.Black
    End If

    m_layout.Rennder(g, locationExLM, sizeExLM, RenderInfo)
  End Sub

  Public Overrides Sub SetData(ByVal value As Object, ByVal g As System.Drawing.Graphics, ByVal iWidth As Integer, ByVal RenderInfo As CRenderInfo)
    m_FileInfo = CType(value, CFileInfo)
    If m_FileInfo IsNot Nothing Then
      If m_FileInfo.m_sName = "" Then m_FileInfo = Nothing
    End If

    If m_FileInfo IsNot Nothing Then
      m_layout.SetText(m_FileInfo.m_sName, g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)
    Else
      m_layout.SetText("Empty", g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)
    End If

    CalculatePreferedHeight(g, iWidth, RenderInfo)

  End Sub


End Class


End Namespace
