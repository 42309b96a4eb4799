' Adapts the general command description for Visual Studio automation: the constructor fills in a
' button-type command, and shadowing properties expose the base's untyped ControlType and Control
' as the EnvDTE enum and a CommandBarControl while still storing them in the base. ButtonText and
' ToolTip compute defaults when nothing is stored (the Name, then "Excute " plus the button text),
' and their setters avoid storing values equal to those defaults, so the defaults keep following
' Name. The wrapped accessors catch exceptions, log them through ErrMsg and return a fallback.
Option Compare Text
Option Explicit On
Option Infer On
Option Strict On
Imports EnvDTE80
Imports EnvDTE
Public Class VSCommandInfo
    Inherits CommandInfo

    Sub New(ByVal vAction As CommandAction, ByVal sName As String,
               Optional ByVal sButtonText As String = "",
                Optional ByVal sToolTip As String = "",
                 Optional ByVal nBitmapResourceId As Integer = 59, Optional ByVal nPosition As Integer = 1)

        ' Goes through the shadowing property, so the enum is stored as an Integer in the base
        ' class.
        ControlType = vsCommandControlType.vsCommandControlTypeButton
        Action = vAction
        ' Name is set before ButtonText, and ButtonText before ToolTip, because each setter
        ' compares against the value set just before it; with Name "Build" and sButtonText
        ' "Build", nothing is stored and the getter still yields "Build".
        Name = sName
        ButtonText = sButtonText
        ToolTip = sToolTip
        BitmapResourceId = nBitmapResourceId
        Position = nPosition
    End Sub

    Public Property Name As String
    Public Property Style As vsCommandStyle = vsCommandStyle.vsCommandStylePictAndText

    Public Shadows Property ControlType As vsCommandControlType
        Get
            Try
                Return CType(MyBase.ControlType, vsCommandControlType)
            Catch ex As Exception
                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return CType(0, vsCommandControlType)
            End Try
        End Get
        Set(ByVal Value As vsCommandControlType)
            Try
                MyBase.ControlType = CInt(Value)
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。

            End Try
        End Set
    End Property

    Public Shadows Property Control As Microsoft.VisualStudio.CommandBars.CommandBarControl
        Get
            Try
                ' The cast throws if the base holds an object that is not a CommandBarControl, and
                ' the catch then returns Nothing.
                Return CType(MyBase.Control, Microsoft.VisualStudio.CommandBars.CommandBarControl)

            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return Nothing

            End Try
        End Get
        Set(ByVal Value As Microsoft.VisualStudio.CommandBars.CommandBarControl)
            Try
                MyBase.Control = Value
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Both flags are combined with Or.
    ''' </summary>
    Public Property Status As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
    Public Property Command As EnvDTE.Command

    Public Overrides Property ButtonText As String
        Get
            Try
                If String.IsNullOrEmpty(MyBase.ButtonText) Then
                    Return Me.Name
                Else
                    Return MyBase.ButtonText
                End If
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return Nothing

            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' Option Compare Text makes this comparison case-insensitive; a value matching
                ' Name is not stored and leaves the stored text as it was, since the getter
                ' already falls back to Name.
                If Value = Name Then Exit Property
                MyBase.ButtonText = Value

            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。

            End Try
        End Set
    End Property

    Public Overrides Property ToolTip As String
        Get
            Try
                ' With Name "Build" and no stored texts, this returns "Excute Build".
                If String.IsNullOrEmpty(MyBase.ToolTip) Then
                    Return "Excute " & Me.ButtonText
                Else
                    Return MyBase.ToolTip
                End If
            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。
                Return Nothing

            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' Setting the generated default clears the stored tooltip, so after ButtonText
                ' becomes "Run" the getter yields "Excute Run" rather than "Excute Build".
                If Value = "Excute " & ButtonText Then
                    MyBase.ToolTip = ""
                    Exit Property
                End If
                MyBase.ToolTip = Value

            Catch ex As Exception

                If ErrMsg(ex) Then System.Diagnostics.Debugger.Break() '由于此语句必须执行，所以要判断对于当前对话框而不是Continue on err才执行。

            End Try
        End Set
    End Property

End Class
