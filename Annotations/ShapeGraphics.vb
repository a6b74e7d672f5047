Imports System.Drawing

#Region "LineGraphic"
'************************************************************************
' Purpose: Represents a unidirectional Line
'************************************************************************
<Serializable(),System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class LineGraphic 
    Inherits ShapeGraphic

	''' <summary>
	''' Every other constructor chains here first, so the assembly check runs before any position,
	''' size or colour is set. Only the runtime type of f is used; its assembly is what gets
	''' checked.
	''' </summary>
	Public Sub New(ByVal f As Object)
			Try
				Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
				If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
					' This is thrown inside the Try, so the Catch below wraps it and callers see
					' "Error recognizing assembly. Unrecognized assembly."
					Throw New Exception("Unrecognized assembly.")
				End If
			Catch ex As Exception
				' Every failure ends here as a plain Exception with only the inner message kept,
				' including f being Nothing (f.GetType throws); the original exception type is
				' lost.
				Throw New Exception("Error recognizing assembly. " + ex.Message)
			End Try
		End Sub

	'************************************************************************
	' Purpose: A Line constructor, which takes a starting point
	'************************************************************************
    Public Sub New(ByVal startPosition As Point, ByVal f As Object)
		' Runs the assembly check before the start point is stored.
		Me.New(f)
      SetStartPosition(startPosition)
    End Sub 'New

	'************************************************************************
	' Purpose: A Line constructor, which takes a starting and ending points
	'************************************************************************
    Public Sub New(ByVal startPosition As Point,ByVal endPosition As Point, ByVal f As Object)
		Me.New(startPosition, f)
        ' Must follow SetStartPosition: the end is stored as an offset from the current start, so
        ' setting it first would measure from the old position.
        Me.SetEndPosition(endPosition)

      'latest addition
      AutoSize = False
    End Sub 'New

	'************************************************************************
	' Purpose: A Line constructor, which takes a starting and ending points
	'           a line width, and a line color
	'************************************************************************
    Public Sub New(ByVal startPosition As Point,ByVal endPosition As Point,ByVal lineWidth As Single,ByVal lineColor As Color, ByVal f As Object)
		' Chains to the two-argument constructor, not the three-argument one, so AutoSize is
		' cleared again below.
		Me.New(startPosition, f)
        Me.SetEndPosition(endPosition)
        ' Me. is required on these two lines: VB names are case-insensitive, so the bare name
        ' would refer to the parameter.
        Me.LineWidth = lineWidth
        Me.LineColor = lineColor

      'latest addition
      AutoSize = False
    End Sub 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		' Any exception in this block, such as a name with no usable token, yields False rather
		' than propagating.
		Try
			Dim s_p As String = a.FullName
			' GetCallingAssembly is evaluated inside this function, so it names the assembly of
			' the method that invoked IsAssemblyAllowed.
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			' LastIndexOf gives -1 when the name has no token; Substring(-1, 31) then throws and
			' the Catch returns False.
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			' 31 is the 15 characters of "PublicKeyToken=" plus a 16-hex-digit token. An unsigned
			' name ends in "PublicKeyToken=null", only 19 characters, so Substring throws and the
			' result is False.
			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			' The two tokens must match exactly; String.Equals is ordinal and case-sensitive.
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

    'Inherited
    Public Overrides Function HitTest(ByVal pt As Point) As Boolean
      ' The path is built unrotated, then rotated about the start point (X, Y) by the same angle
      ' Draw uses, so hits follow the drawn line. pt must be in the shape's own coordinates; no
      ' world transform of a Graphics is applied here.
      Dim gp As New System.Drawing.Drawing2D.GraphicsPath
      Dim m As New System.Drawing.Drawing2D.Matrix
      ' IsOutlineVisible tests pt against the line as this pen would stroke it, so the clickable
      ' band widens with LineWidth.
      Dim p As New System.Drawing.Pen(LineColor, LineWidth)
      gp.AddLine(X, Y, X + Width, Y + Height)
      ' Applied even when Rotation is 0, which leaves the path unchanged.
      m.RotateAt(Rotation, New System.Drawing.PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Append)
      gp.Transform(m)
      HitTest = gp.IsOutlineVisible(pt, p)
      gp.Dispose()
      m.Dispose()
      p.Dispose()
    End Function

    ''' <summary>
    ''' Returns the Line's start position
    ''' </summary>
    Public Function GetStartPosition() As Point
        Return GetPosition()
    End Function

    ''' <summary>
    ''' Sets the Line's start position
    ''' </summary>
    Public Sub SetStartPosition(Value As Point)
        Me.SetPosition(Value)
    End Sub

    Public Function GetEndPosition() As Point
        Dim loc As Point
        ' End = start + size. Size can be negative: start (10, 20) and end (4, 50) store Width -6,
        ' Height 30.
        loc = New Point(m_Position.X, m_Position.Y)
        loc.X += m_Size.Width
        loc.Y += m_Size.Height

        Return loc
    End Function

    Public Sub SetEndPosition(Value As Point)
        ' Only the offset from m_Position is kept, not the absolute end; GetEndPosition rebuilds
        ' it as m_Position plus m_Size.
        m_Size.Width = Value.X - m_Position.X
        m_Size.Height = Value.Y - m_Position.Y
    End Sub


	Public Overrides Sub Draw(ByVal g As Graphics)
    ' The container saves the graphics state; EndContainer below restores it so this shape's
    ' rotation does not carry over to what is drawn next.
    Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
    ' Graphics.Transform returns a copy, so the rotated matrix must be assigned back to take
    ' effect.
    Dim m As Drawing2D.Matrix = g.Transform
    If m_Rotation <> 0 Then
      ' Angle is in degrees about the start point (X, Y); Prepend turns the shape before the
      ' world transform already on g, so the start point stays where g puts it.
      m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
      g.Transform = m
    End If
    Dim p As New Pen(LineColor, LineWidth)
    g.DrawLine(p, X, Y, X + Width, Y + Height)
    g.EndContainer(state)
    p.Dispose()
    m.Dispose()
  End Sub 'Draw

End Class 'LineGraphic

#End Region

#Region "ArrowGraphic"
'************************************************************************
' Purpose: Represents a unidirectional Arrow
'************************************************************************
<Serializable(),System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class ArrowGraphic  
    Inherits ShapeGraphic

	''' <summary>
	''' Same assembly gate as LineGraphic: every other constructor chains here before any state is
	''' set.
	''' </summary>
	Public Sub New(ByVal f As Object)
			Try
				Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
				If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
					Throw New Exception("Unrecognized assembly.")
				End If
			Catch ex As Exception
				Throw New Exception("Error recognizing assembly. " + ex.Message)
			End Try
		End Sub

	'************************************************************************
	' Purpose: an Arrow constructor, which takes a starting point
	'************************************************************************
	Public Sub New(ByVal startPosition As Point, ByVal f As Object)
		Me.New(f)
		SetStartPosition(startPosition)
	End Sub 'Arrow 'New

	'************************************************************************
	' Purpose: an Arrow constructor, which takes a starting and ending points
	'************************************************************************
	Public Sub New(ByVal startPosition As Point, ByVal endPosition As Point, ByVal f As Object)
		Me.New(startPosition, f)
		' Must follow SetStartPosition, since the end is stored as an offset from the start.
		Me.SetEndPosition(endPosition)

		'latest addition
		AutoSize = False
	End Sub 'Arrow 'New

	'************************************************************************
	' Purpose: an Arrow constructor, which takes a starting and ending points
	'           a line width, and a line color
	'************************************************************************
	Public Sub New(ByVal startPosition As Point, ByVal endPosition As Point, ByVal lineWidth As Single, ByVal lineColor As Color, ByVal f As Object)
		Me.New(startPosition, f)
		Me.SetEndPosition(endPosition)
		' Me. is required on these two lines because the parameters share the property names.
		Me.LineWidth = lineWidth
		Me.LineColor = lineColor

		'latest addition
		AutoSize = False
	End Sub 'Arrow 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		Try
			Dim s_p As String = a.FullName
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

    'Inherited
    Public Overrides Function HitTest(ByVal pt As Point) As Boolean
      ' Hit-tests the shaft only, rotated about (X, Y) as in Draw; the arrowhead cap is not part
      ' of the path.
      Dim gp As New System.Drawing.Drawing2D.GraphicsPath
      Dim m As New System.Drawing.Drawing2D.Matrix
      Dim p As New System.Drawing.Pen(LineColor, LineWidth)
      gp.AddLine(X, Y, X + Width, Y + Height)
      m.RotateAt(Rotation, New System.Drawing.PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Append)
      gp.Transform(m)
      HitTest = gp.IsOutlineVisible(pt, p)
      gp.Dispose()
      m.Dispose()
      p.Dispose()
    End Function

    ''' <summary>
    ''' Returns the Line's start position
    ''' </summary>
    Public Function GetStartPosition() As Point
        Return GetPosition()
    End Function

    ''' <summary>
    ''' Sets the Line's start position
    ''' </summary>
    Public Sub SetStartPosition(Value As Point)
        Me.SetPosition(Value)
    End Sub

    Public Function GetEndPosition() As Point
        Dim loc As Point
        loc = New Point(m_Position.X, m_Position.Y)
        loc.X += m_Size.Width
        loc.Y += m_Size.Height

        Return loc
    End Function

    Public Sub SetEndPosition(Value As Point)
        m_Size.Width = Value.X - m_Position.X
        m_Size.Height = Value.Y - m_Position.Y
    End Sub

    Public Overrides Sub Draw(ByVal g As Graphics)
        Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
        Dim m As Drawing2D.Matrix = g.Transform
        If m_Rotation <> 0 Then
            m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
            g.Transform = m
        End If
        Dim p As New Pen(LineColor, LineWidth)
        ' Round anchor at the start, arrowhead at the end point, so the arrow points from start to
        ' end.
        p.StartCap = Drawing2D.LineCap.RoundAnchor
        p.EndCap = Drawing2D.LineCap.ArrowAnchor
        g.DrawLine(p, X, Y, X + Width, Y + Height)
        g.EndContainer(state)
        p.Dispose()
        m.Dispose()
    End Sub 'Draw

End Class 'Arrow

#End Region

#Region "HighlightGraphic"
'************************************************************************
' Purpose: Represents a rectangle that highlights an area
'************************************************************************
<Serializable(),System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class HighlightGraphic 
    Inherits ShapeGraphic

	''' <summary>
	''' Same assembly gate as LineGraphic: every other constructor chains here before any state is
	''' set.
	''' </summary>
	Public Sub New(ByVal f As Object)
		Try
			Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
			If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
				Throw New Exception("Unrecognized assembly.")
			End If
		Catch ex As Exception
			Throw New Exception("Error recognizing assembly. " + ex.Message)
		End Try
	End Sub

  '************************************************************************
  ' Purpose: a highlight constructor, which takes a starting point
  '************************************************************************
  Public Sub New(ByVal graphicPosition As Point, ByVal f As Object)
	  Me.New(f)
  SetPosition(graphicPosition)
  End Sub 'Highlight 'New

  '************************************************************************
  ' Purpose: a highlight constructor, which takes a starting point and a size
  '************************************************************************
  Public Sub New(ByVal graphicPosition As Point,ByVal graphicSize As Size, ByVal f As Object)
	  Me.New(graphicPosition, f)
      SetSize(graphicSize)

    'latest addition
    AutoSize = False
  End Sub 'Highlight 'New

  '************************************************************************
  ' Purpose: A Highlight constructor which takes a position and a rotation
  '************************************************************************
  Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal f As Object)
	  Me.New(f)
      SetPosition(graphicPosition)
      ' Me. is required: the parameter Rotation hides the property of the same name.
      Me.Rotation = Rotation
  End Sub 'New

  '************************************************************************
  ' Purpose: A Highlight constructor which takes a position, a size, and rotation
  '************************************************************************
  Public Sub New(ByVal graphicPosition As Point,ByVal graphicSize As Size, ByVal Rotation As Single, ByVal f As Object)
	  ' Chains through the rotation constructor, so the check, position and rotation are all set
	  ' before the size.
	  Me.New(graphicPosition, Rotation, f)
      SetSize(graphicSize)

    'latest addition
    AutoSize = False
  End Sub 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		Try
			Dim s_p As String = a.FullName
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

    'Inherited    
    Public Overrides Sub Draw(ByVal g As Graphics)
    Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
    Dim m As Drawing2D.Matrix = g.Transform
    ' Rotates about the top-left corner (X, Y), not the centre.
    If m_Rotation <> 0 Then
      m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
      g.Transform = m
    End If
    Dim rect As New Rectangle(X, Y, Width, Height)
    If Fill Then
        ' FromArgb replaces FillColor's alpha with m_fillTransparency, which must be 0 to 255 or
        ' an ArgumentException is thrown; 0 gives an invisible fill, 255 an opaque one. The fill
        ' is drawn before the outline so the border stays on top.
        Dim fillBrush As New SolidBrush(Color.FromArgb(m_fillTransparency, FillColor))
        g.FillRectangle(fillBrush, rect)
        fillBrush.Dispose()
    End If
    Dim p As Pen = New Pen(LineColor, LineWidth)
    g.DrawRectangle(p, rect)
    g.EndContainer(state)
    p.Dispose()
    m.Dispose()
  End Sub

End Class 'Highlight

#End Region

#Region "HideGraphic"
<Serializable(), System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class HideGraphic  
    Inherits ShapeGraphic

	''' <summary>
	''' Same assembly gate as LineGraphic: every other constructor chains here before any state is
	''' set.
	''' </summary>
	Public Sub New(ByVal f As Object)
			Try
				Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
				If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
					Throw New Exception("Unrecognized assembly.")
				End If
			Catch ex As Exception
				Throw New Exception("Error recognizing assembly. " + ex.Message)
			End Try
		End Sub

	'************************************************************************
	' Purpose: a Hide constructor, which takes a starting point
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
	End Sub 'Hide 'New

	'************************************************************************
	' Purpose: a Hide constructor, which takes a starting point and a size
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal f As Object)
		Me.New(graphicPosition, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'Hide 'New

	'************************************************************************
	' Purpose: A Hide constructor which takes a position and a rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
		' Me. is required: the parameter Rotation hides the property of the same name.
		Me.Rotation = Rotation
	End Sub 'New

	'************************************************************************
	' Purpose: A Hide constructor which takes a position, a size, and rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single, ByVal f As Object)
		Me.New(graphicPosition, Rotation, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		Try
			Dim s_p As String = a.FullName
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

	'Inherited    
	Public Overrides Sub Draw(ByVal g As Graphics)
		Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
		Dim m As Drawing2D.Matrix = g.Transform
		If m_Rotation <> 0 Then
			m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
			g.Transform = m
		End If
		Dim rect As New Rectangle(X, Y, Width, Height)
		If Fill Then
			' Alpha comes from m_fillTransparency (0 to 255); the fill goes first so the outline
			' stays visible on top.
			Dim fillBrush As New SolidBrush(Color.FromArgb(m_fillTransparency, FillColor))
			g.FillRectangle(fillBrush, rect)
			fillBrush.Dispose()
		End If
		Dim p As Pen = New Pen(LineColor, LineWidth)
		g.DrawRectangle(p, rect)
		g.EndContainer(state)
		p.Dispose()
		m.Dispose()
	End Sub

End Class 'HideGraphic

#End Region

#Region "EllipseGraphic"
'************************************************************************
' Purpose: Represents an ellipse that highlights an area
'************************************************************************
<Serializable(),System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class EllipseGraphic  
    Inherits ShapeGraphic

	''' <summary>
	''' Same assembly gate as LineGraphic: every other constructor chains here before any state is
	''' set.
	''' </summary>
	Public Sub New(ByVal f As Object)
			Try
				Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
				If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
					Throw New Exception("Unrecognized assembly.")
				End If
			Catch ex As Exception
				Throw New Exception("Error recognizing assembly. " + ex.Message)
			End Try
		End Sub

	'************************************************************************
	' Purpose: a Ellipse constructor, which takes a starting point
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
	End Sub 'Ellipse 'New

	'************************************************************************
	' Purpose: a Ellipse constructor, which takes a starting point and a size
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal f As Object)
		Me.New(graphicPosition, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'Ellipse 'New

	'************************************************************************
	' Purpose: A Ellipse constructor which takes a position and a rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
		' Me. is required: the parameter Rotation hides the property of the same name.
		Me.Rotation = Rotation
	End Sub 'New

	'************************************************************************
	' Purpose: A Ellipse constructor which takes a position, a size, and rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single, ByVal f As Object)
		Me.New(graphicPosition, Rotation, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		Try
			Dim s_p As String = a.FullName
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

	'Inherited    
	Public Overrides Sub Draw(ByVal g As Graphics)
		Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
		Dim m As Drawing2D.Matrix = g.Transform
		If m_Rotation <> 0 Then
			' Rotates about the top-left of the bounding rectangle (X, Y), not the ellipse centre.
			m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
			g.Transform = m
		End If
		Dim rect As New Rectangle(X, Y, Width, Height)
		If Fill Then
			' Fill and outline use the same bounding rectangle, so they line up; alpha comes from
			' m_fillTransparency (0 to 255).
			Dim fillBrush As New SolidBrush(Color.FromArgb(m_fillTransparency, FillColor))
			g.FillEllipse(fillBrush, rect)
			fillBrush.Dispose()
		End If
		Dim p As Pen = New Pen(LineColor, LineWidth)
		g.DrawEllipse(p, rect)
		g.EndContainer(state)
		p.Dispose()
		m.Dispose()
	End Sub

End Class 'EllipseGraphic

#End Region

#Region "ZoneGraphic"
<Serializable(), System.Security.Permissions.StrongNameIdentityPermission(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> Partial Public Class ZoneGraphic
	Inherits ShapeGraphic

	''' <summary>
	''' Same assembly gate as LineGraphic: every other constructor chains here before any state is
	''' set.
	''' </summary>
	Public Sub New(ByVal f As Object)
		Try
			Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType())
			If Not IsAssemblyAllowed(a) OrElse Not IsAssemblyAllowed(CallingAssembly()) Then
				Throw New Exception("Unrecognized assembly.")
			End If
		Catch ex As Exception
			Throw New Exception("Error recognizing assembly. " + ex.Message)
		End Try
	End Sub

	'************************************************************************
	' Purpose: a Zone constructor, which takes a starting point
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
	End Sub 'Zone 'New

	'************************************************************************
	' Purpose: a Zone constructor, which takes a starting point and a size
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal f As Object)
		Me.New(graphicPosition, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'Zone 'New

	'************************************************************************
	' Purpose: A Zone constructor which takes a position and a rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal f As Object)
		Me.New(f)
		SetPosition(graphicPosition)
		' Me. is required: the parameter Rotation hides the property of the same name.
		Me.Rotation = Rotation
	End Sub 'New

	'************************************************************************
	' Purpose: A Zone constructor which takes a position, a size, and rotation
	'************************************************************************
	Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single, ByVal f As Object)
		Me.New(graphicPosition, Rotation, f)
		SetSize(graphicSize)

		'latest addition
		AutoSize = False
	End Sub 'New

	''' <summary>
	''' Check if the type is allowed to instanciate
	''' </summary>
	Private Function IsAssemblyAllowed(ByVal a As System.Reflection.Assembly) As Boolean
		Try
			Dim s_p As String = a.FullName
			Dim l_caler As String = System.Reflection.Assembly.GetCallingAssembly().FullName
			Dim l_idx As Integer = l_caler.LastIndexOf("PublicKeyToken")
			Dim l_idx2 As Integer = s_p.LastIndexOf("PublicKeyToken")

			Dim callingAssemblyRef As String = l_caler.Substring(l_idx, 31)
			Dim assemblyTocheck As String = s_p.Substring(l_idx2, 31)

			'IsAssemblyAllowed isn't the best way to verify the license here, but just 
			'pun the one you prefer. This is just an example
			Return callingAssemblyRef.Equals(assemblyTocheck)
		Catch
			Return False
		End Try
	End Function

	'Inherited    
	Public Overrides Sub Draw(ByVal g As Graphics)
		Dim state As Drawing2D.GraphicsContainer = g.BeginContainer
		Dim m As Drawing2D.Matrix = g.Transform
		If m_Rotation <> 0 Then
			m.RotateAt(m_Rotation, New PointF(X, Y), System.Drawing.Drawing2D.MatrixOrder.Prepend)
			g.Transform = m
		End If
		Dim rect As New Rectangle(X, Y, Width, Height)
		If Fill Then
			' Alpha comes from m_fillTransparency (0 to 255); the fill goes first so the outline
			' stays visible on top.
			Dim fillBrush As New SolidBrush(Color.FromArgb(m_fillTransparency, FillColor))
			g.FillRectangle(fillBrush, rect)
			fillBrush.Dispose()
		End If
		Dim p As Pen = New Pen(LineColor, LineWidth)
		g.DrawRectangle(p, rect)
		g.EndContainer(state)
		p.Dispose()
		m.Dispose()
	End Sub

End Class 'ZoneGraphic

#End Region
