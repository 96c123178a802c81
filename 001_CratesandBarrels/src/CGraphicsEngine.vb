' Chooses Direct3D settings from the default adapter's capabilities, then creates and maintains
' the game's windowed device. DetermineDefaultSettings must run first, because it fills the shared
' fields for vertex processing, texture filter, multisampling and depth format that Initialize
' copies into the present parameters and the device. Reset applies the chosen filter to sampler 0
' of the created device, and ForceReset resets the device with the same stored present parameters.
' Failures come back as False together with a message in a ByRef string, and no exception escapes.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Friend Class CGraphicsEngine

    'GLOBALS
    Private WithEvents m_device As Microsoft.DirectX.Direct3D.Device

    ''' <summary>
    ''' FindSupportedMultiSampleTypes fills this list, always putting None first; it appends on each
    ''' call and never clears the list.
    ''' </summary>
    Friend Shared m_supportedMultiSampleTypes As New List(Of Microsoft.DirectX.Direct3D.MultiSampleType)
    Friend Shared m_multiSamplingType As Direct3D.MultiSampleType
    ''' <summary>
    ''' Adapter index used by every capability, multisample and depth-format query in this class.
    ''' </summary>
    Friend Shared m_defaultAdaptor As Int32
    Friend Shared m_deviceCapabilities As Direct3D.Caps
    ''' <summary>
    ''' Kept after Initialize so that ForceReset can reset the device with exactly the same
    ''' settings.
    ''' </summary>
    Friend Shared m_presentParameters As Direct3D.PresentParameters
    Friend Shared m_createFlags As Direct3D.CreateFlags
    Friend Shared m_supportsDirectionalLights As Boolean
    Friend Shared m_textureFilter As Direct3D.TextureFilter
    Friend Shared m_depthBufferFormat As Direct3D.DepthFormat

    'Let us refer to the device from outside the class, but only as a read-only property
    Friend ReadOnly Property Device() As Microsoft.DirectX.Direct3D.Device
        Get
            Return m_device
        End Get
    End Property

    ''' <summary>
    ''' Tries sample counts from highest to lowest against the current display format in windowed
    ''' mode and adds each type the hardware device accepts.
    ''' </summary>
    Private Shared Sub FindSupportedMultiSampleTypes()

        Dim qualityLevels As Int32

        m_supportedMultiSampleTypes.Add(Direct3D.MultiSampleType.None)

        If Direct3D.Manager.CheckDeviceMultiSampleType(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                               Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format, True, Direct3D.MultiSampleType.SixteenSamples, qualityLevels, qualityLevels) = True Then

            m_supportedMultiSampleTypes.Add(Direct3D.MultiSampleType.SixteenSamples)
        End If

        If Direct3D.Manager.CheckDeviceMultiSampleType(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                              Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format, True, Direct3D.MultiSampleType.EightSamples, qualityLevels, qualityLevels) = True Then

            m_supportedMultiSampleTypes.Add(Direct3D.MultiSampleType.EightSamples)
        End If

        If Direct3D.Manager.CheckDeviceMultiSampleType(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                              Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format, True, Direct3D.MultiSampleType.FourSamples, qualityLevels, qualityLevels) = True Then

            m_supportedMultiSampleTypes.Add(Direct3D.MultiSampleType.FourSamples)
        End If

        If Direct3D.Manager.CheckDeviceMultiSampleType(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                              Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format, True, Direct3D.MultiSampleType.TwoSamples, qualityLevels, qualityLevels) = True Then

            m_supportedMultiSampleTypes.Add(Direct3D.MultiSampleType.TwoSamples)
        End If

    End Sub

    Friend Shared Function DetermineDefaultSettings(ByRef sError As String) As Boolean

        Dim currentFormat As Direct3D.Format
        ' Default message, which stays in place for any exception that does not set its own text.
        sError = "Unknown graphics problem."

        Try
            'Find our default adaptor
            m_defaultAdaptor = Direct3D.Manager.Adapters.Default.Adapter

            'Obtain our device capabilities
            m_deviceCapabilities = Direct3D.Manager.GetDeviceCaps(m_defaultAdaptor, Direct3D.DeviceType.Hardware)

            ' Must come after m_defaultAdaptor is set, because every check inside it queries that
            ' adapter.
            FindSupportedMultiSampleTypes()

            'How are we going to process vertices
            If m_deviceCapabilities.DeviceCaps.SupportsHardwareTransformAndLight = True Then
                'The card reports it can do hardware transform and light, so this is the best option.
                m_createFlags = Direct3D.CreateFlags.HardwareVertexProcessing
            Else
                ' Without hardware transform and lighting, vertex work falls back to the CPU.
                m_createFlags = Direct3D.CreateFlags.SoftwareVertexProcessing
            End If

            'Check our device capabilities and log any problematic issues
            'These are basic assumptions of what we need our hardware to do
            If m_deviceCapabilities.VertexProcessingCaps.SupportsDirectionalLights = True AndAlso _
                    m_deviceCapabilities.MaxActiveLights > 1 Then
                ' Needs directional-light support and more than one active light; a False result
                ' here does not make this function fail.
                m_supportsDirectionalLights = True
            Else
                m_supportsDirectionalLights = False
            End If

            'Determine our highest (supported) texture filter
            If m_deviceCapabilities.TextureFilterCaps.SupportsMagnifyAnisotropic = True Or _
                m_deviceCapabilities.TextureFilterCaps.SupportsMinifyAnisotropic = True Then
                ' Anisotropic is chosen if either magnify or minify supports it; Reset later
                ' applies it only in the directions the caps allow.
                m_textureFilter = Direct3D.TextureFilter.Anisotropic
            ElseIf m_deviceCapabilities.TextureFilterCaps.SupportsMagnifyLinear = True Or _
                m_deviceCapabilities.TextureFilterCaps.SupportsMinifyLinear = True Then
                m_textureFilter = Direct3D.TextureFilter.Linear
            Else
                m_textureFilter = Direct3D.TextureFilter.Point
            End If

            m_multiSamplingType = Direct3D.MultiSampleType.None
            Select Case EAntiAlias.m2_Samples
                Case EAntiAlias.m16_Samples
                    If m_supportedMultiSampleTypes.Contains(Direct3D.MultiSampleType.SixteenSamples) Then
                        m_multiSamplingType = Direct3D.MultiSampleType.SixteenSamples
                    End If
                Case EAntiAlias.m8_Samples
                    If m_supportedMultiSampleTypes.Contains(Direct3D.MultiSampleType.SixteenSamples) Then
                        m_multiSamplingType = Direct3D.MultiSampleType.EightSamples
                    End If
                Case EAntiAlias.m4_Samples
                    If m_supportedMultiSampleTypes.Contains(Direct3D.MultiSampleType.SixteenSamples) Then
                        m_multiSamplingType = Direct3D.MultiSampleType.FourSamples
                    End If
                Case EAntiAlias.m2_Samples
                    If m_supportedMultiSampleTypes.Contains(Direct3D.MultiSampleType.SixteenSamples) Then
                        m_multiSamplingType = Direct3D.MultiSampleType.TwoSamples
                    End If
            End Select

            m_multiSamplingType = Direct3D.MultiSampleType.None 'Override to deactivate multisampling until it is fixed

            ' Depth formats are tried from best to worst against the current display format:
            ' 24-bit without stencil, then 24-bit with stencil, then 16-bit.
            currentFormat = Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format
            If Direct3D.Manager.CheckDepthStencilMatch(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                                currentFormat, currentFormat, Direct3D.DepthFormat.D24X8) = True Then

                m_depthBufferFormat = DepthFormat.D24X8
            ElseIf Direct3D.Manager.CheckDepthStencilMatch(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                                 currentFormat, currentFormat, Direct3D.DepthFormat.D24S8) = True Then

                m_depthBufferFormat = DepthFormat.D24S8
            ElseIf Direct3D.Manager.CheckDepthStencilMatch(m_defaultAdaptor, Direct3D.DeviceType.Hardware, _
                                 currentFormat, currentFormat, Direct3D.DepthFormat.D16) = True Then

                m_depthBufferFormat = DepthFormat.D16
            Else
                'If we make it here, then we have a card with less than 16-bit z-buffer, which this game cannot support
                sError = "Graphics card cannot support a minimum of 16-bit depth buffer"
                ' Throwing after sError is set sends control to the Catch, which returns False and
                ' keeps this specific message.
                Throw New Exception
            End If

        Catch ex As Exception
            'Something went wrong, this computer cannot run the game
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Relies on DetermineDefaultSettings having filled m_multiSamplingType, m_depthBufferFormat
    ''' and m_createFlags; if it was not called, these fields keep their default values.
    ''' </summary>
    Friend Function Initialize(ByVal Target As System.Windows.Forms.Control, ByRef sError As String) As Boolean

        'DO NOT OVERRIDE ANTI-ALIAS SETTINGS IN THIS FUNCTION
        'Put any hacks or overrides in ::OnResetDevice() so they can be reapplied when the device is recreated from a lost state

        m_presentParameters = New Direct3D.PresentParameters

        With m_presentParameters
            .Windowed = True
            .SwapEffect = Direct3D.SwapEffect.Discard
            .EnableAutoDepthStencil = True
            .MultiSample = m_multiSamplingType
            .MultiSampleQuality = 0
            .AutoDepthStencilFormat = m_depthBufferFormat
            .DeviceWindow = Target
            .BackBufferCount = 1
            ' The back buffer takes the desktop's current format and the target control's size at
            ' the moment of this call.
            .BackBufferFormat = Direct3D.Manager.Adapters(m_defaultAdaptor).CurrentDisplayMode.Format
            .BackBufferWidth = Target.Width
            .BackBufferHeight = Target.Height

            'Vsync
            .PresentationInterval = Direct3D.PresentInterval.One
        End With

        Try

            'Pass through our objects to our new device
            m_device = New Direct3D.Device(0, Direct3D.DeviceType.Hardware, Target, m_createFlags, m_presentParameters)
            ' Depth testing is turned on and counter-clockwise triangles are culled, so only
            ' clockwise-wound faces are drawn.
            m_device.RenderState.ZBufferEnable = True
            m_device.RenderState.CullMode = Direct3D.Cull.CounterClockwise
        Catch ex As Exception

            ' A failed device creation becomes a message and a False result, and no new device is
            ' assigned to m_device.
            sError = "Could not initialise graphics engine: " & ex.Message
            Return False

        End Try

        Return True

    End Function

    Friend Sub Reset()

        ' Does nothing until Initialize has created a device.
        If m_device Is Nothing Then
            Exit Sub
        End If

        ' The chosen filter is applied in each direction separately: magnify keeps its current
        ' setting if the caps lack it, and an unsupported minify falls back to None. Mip levels
        ' blend linearly in both the anisotropic and linear cases.
        Select Case m_textureFilter
            Case Direct3D.TextureFilter.Anisotropic
                If m_deviceCapabilities.TextureFilterCaps.SupportsMagnifyAnisotropic = True Then
                    m_device.SamplerState(0).MagFilter = Direct3D.TextureFilter.Anisotropic
                End If
                If m_deviceCapabilities.TextureFilterCaps.SupportsMinifyAnisotropic = True Then
                    m_device.SamplerState(0).MinFilter = Direct3D.TextureFilter.Anisotropic
                Else
                    m_device.SamplerState(0).MinFilter = Direct3D.TextureFilter.None
                End If
                m_device.SamplerState(0).MipFilter = Direct3D.TextureFilter.Linear
            Case Direct3D.TextureFilter.Linear
                If m_deviceCapabilities.TextureFilterCaps.SupportsMagnifyLinear = True Then
                    m_device.SamplerState(0).MagFilter = Direct3D.TextureFilter.Linear
                End If
                If m_deviceCapabilities.TextureFilterCaps.SupportsMinifyLinear = True Then
                    m_device.SamplerState(0).MinFilter = Direct3D.TextureFilter.Linear
                Else
                    m_device.SamplerState(0).MinFilter = Direct3D.TextureFilter.None
                End If
                m_device.SamplerState(0).MipFilter = Direct3D.TextureFilter.Linear
            Case Else
                ' Point filtering is used for all three stages when neither anisotropic nor linear
                ' filtering was found.
                m_device.SamplerState(0).MinFilter = Direct3D.TextureFilter.Point
                m_device.SamplerState(0).MagFilter = Direct3D.TextureFilter.Point
                m_device.SamplerState(0).MipFilter = Direct3D.TextureFilter.Point
        End Select

        ' Taken from the caps whichever filter was chosen, although it affects only anisotropic
        ' filtering.
        m_device.SamplerState(0).MaxAnisotropy = m_deviceCapabilities.MaxAnisotropy

    End Sub

    Friend Sub ForceReset()
        ' Reset takes an array of present parameters, here one entry for the single swap chain. A
        ' device reset returns render and sampler states to their defaults, so the filters from
        ' Reset and the z-buffer and cull settings from Initialize do not carry over.
        m_device.Reset(New Microsoft.DirectX.Direct3D.PresentParameters() {m_presentParameters})
    End Sub

End Class
