Option Explicit On
Option Strict On

Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource module for the project's default resources.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Detector.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  POI Loader's default settings, one "name"="value" per line.
        '''</summary>
        Friend ReadOnly Property Garmin2530() As String
            Get
                Return ResourceManager.GetString("Garmin2530")
            End Get
        End Property
    End Module
End Namespace
