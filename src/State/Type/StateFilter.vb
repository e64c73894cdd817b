' Creates Direct3D 11 sampler states through SlimDX and caches them, so each distinct combination
' of sampler settings is built only once. The named preset functions fix the address modes, border
' colour, comparison, filter and anisotropy, then pass them to Get_Filter. Get_Filter packs every
' setting into a value-tuple key and returns the cached SamplerState on a hit. On a miss it fills
' a reused SamplerDescription, creates the state on the engine device and stores it. Callers share
' the returned objects, and the class owns them and releases all of them in Dispose, after which
' no lookup may be made.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports ValdeNor.Manager
Imports System.Collections

Namespace State.Type
    Friend Class StateFilter
        Implements IDisposable

#Region "Declarations"
        ''' <summary>
        ''' TZManager.Instance is read once, when a StateFilter is constructed, so the manager must
        ''' already exist then. Its engine device (mEngine.mDev) is only reached on a cache miss, so
        ''' it must be created before the first new sampler is requested.
        ''' </summary>
        Private ReadOnly Manager As TZManager = TZManager.Instance
#End Region

        ''' <summary>
        ''' Holds the key of the most recent Get_Filter call and is overwritten on every call, so
        ''' its value means nothing between calls; the nested tuple carries MaximumLod, MinimumLod
        ''' and MipLodBias in that order.
        ''' </summary>
        Private myTuple As (AddressU As TextureAddressMode,
                            AddressV As TextureAddressMode,
                            AddressW As TextureAddressMode,
                            BorderColor As Color4,
                            Comparison As Comparison,
                            TextureFilter As Filter,
                            MaximumAnisotropy As Integer,
                            LodMaxMinBias As (MaxLod As Single, MinLod As Single, Bias As Single))

        ''' <summary>
        ''' Cache of created samplers keyed by every setting. ValueTuple equality compares each
        ''' element, including the nested LOD tuple and the Color4, so presets that differ only in
        ''' comparison or border colour get separate sampler objects even where that value does not
        ''' change sampling. For example, Filter_Point_Wrap (Never) and Filter_Point_Clamp
        ''' (LessEqual) never share an entry.
        ''' </summary>
        Private list_Filter As Generic.Dictionary(Of
                            (AddressU As TextureAddressMode,
                            AddressV As TextureAddressMode,
                            AddressW As TextureAddressMode,
                            BorderColor As Color4,
                            Comparison As Comparison,
                            TextureFilter As Filter,
                            MaximumAnisotropy As Integer,
                            LodMaxMinBias As (MaxLod As Single, MinLod As Single, Bias As Single)), SamplerState) = New Generic.Dictionary(Of
                            (AddressU As TextureAddressMode,
                            AddressV As TextureAddressMode,
                            AddressW As TextureAddressMode,
                            BorderColor As Color4,
                            Comparison As Comparison,
                            TextureFilter As Filter,
                            MaximumAnisotropy As Integer,
                            LodMaxMinBias As (MaxLod As Single, MinLod As Single, Bias As Single)), SamplerState)

        ''' <summary>
        ''' Reused for every creation; Get_Filter overwrites the address modes, border colour,
        ''' filter, comparison, anisotropy and all three LOD values before each FromDescription
        ''' call, so nothing from an earlier call carries over.
        ''' </summary>
        Private mFilterDescription As SamplerDescription
#Region "Properties"


#End Region

        ''' <summary>
        ''' Point presets pass 0 for anisotropy and for all three LOD values. MaximumLod is
        ''' therefore 0, which clamps sampling to the most detailed mip level, and the nested key is
        ''' (0, 0, 0).
        ''' </summary>
        Friend Function Filter_Point_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.Never, Filter.MinMagMipPoint, 0, 0, 0, 0)
        End Function
        Friend Function Filter_Point_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.Never, Filter.MinMagMipPoint, 0, 0, 0, 0)
        End Function
        ''' <summary>
        ''' Uses a literal opaque white Color4 instead of the colour lookup, so it is cached apart
        ''' from Filter_Point_Border even though both use border addressing.
        ''' </summary>
        Friend Function Filter_Point_Border_White() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, New Color4(1.0F, 1.0F, 1.0F, 1.0F), Comparison.Never, Filter.MinMagMipPoint, 0, 0, 0, 0)
        End Function
        ''' <summary>
        ''' U wraps while only V and W use the border colour. The filter is a comparison filter, so
        ''' Direct3D compares the fetched value against a reference given by the shader using
        ''' Greater and returns the filtered comparison result rather than a colour; the LOD values
        ''' are 0 as in the point presets.
        ''' </summary>
        Friend Function Filter_Bilinear_Border_White() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Border, TextureAddressMode.Border, New Color4(1.0F, 1.0F, 1.0F, 1.0F), Comparison.Greater, Filter.ComparisonMinMagLinearMipPoint, 0, 0, 0, 0)
        End Function
        ''' <summary>
        ''' Clamp and mirror point presets use LessEqual where wrap and border use Never. With a
        ''' non-comparison filter Direct3D ignores the comparison function, so this only yields
        ''' distinct cache keys.
        ''' </summary>
        Friend Function Filter_Point_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipPoint, 0, 0, 0, 0)
        End Function
        Friend Function Filter_Point_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipPoint, 0, 0, 0, 0)
        End Function

        ''' <summary>
        ''' From here on the presets pass only the anisotropy, so the optional LOD parameters take
        ''' their defaults. MaximumLod is Single.MaxValue, and MinimumLod and bias are 0 because
        ''' Nothing for a Single is 0. The whole mip chain is usable and the nested key is
        ''' (Single.MaxValue, 0, 0).
        ''' </summary>
        Friend Function Filter_Bilinear_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagLinearMipPoint, 0)
        End Function
        Friend Function Filter_Bilinear_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagLinearMipPoint, 0)
        End Function
        Friend Function Filter_Bilinear_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagLinearMipPoint, 0)
        End Function
        Friend Function Filter_Bilinear_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagLinearMipPoint, 0)
        End Function

        ''' <summary>
        ''' Trilinear presets use MinMagMipLinear, which also blends between neighbouring mip
        ''' levels, unlike the bilinear presets that pick the nearest mip.
        ''' </summary>
        Friend Function Filter_Trilinear_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipLinear, 0)
        End Function
        Friend Function Filter_Trilinear_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipLinear, 0)
        End Function
        Friend Function Filter_Trilinear_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipLinear, 0)
        End Function
        Friend Function Filter_Trilinear_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.MinMagMipLinear, 0)
        End Function

        ''' <summary>
        ''' The anisotropic presets differ only in MaximumAnisotropy (1, 2, 4, 8 or 16) and address
        ''' mode. Each pair is its own cache entry, so these twenty functions can create up to
        ''' twenty sampler objects.
        ''' </summary>
        Friend Function Filter_AnisotropicX1_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 1)
        End Function
        Friend Function Filter_AnisotropicX1_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 1)
        End Function
        Friend Function Filter_AnisotropicX1_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 1)
        End Function
        Friend Function Filter_AnisotropicX1_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 1)
        End Function

        Friend Function Filter_AnisotropicX2_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 2)
        End Function
        Friend Function Filter_AnisotropicX2_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 2)
        End Function
        Friend Function Filter_AnisotropicX2_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 2)
        End Function
        Friend Function Filter_AnisotropicX2_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 2)
        End Function

        Friend Function Filter_AnisotropicX4_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 4)
        End Function
        Friend Function Filter_AnisotropicX4_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 4)
        End Function
        Friend Function Filter_AnisotropicX4_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 4)
        End Function
        Friend Function Filter_AnisotropicX4_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 4)
        End Function

        Friend Function Filter_AnisotropicX8_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 8)
        End Function
        Friend Function Filter_AnisotropicX8_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 8)
        End Function
        Friend Function Filter_AnisotropicX8_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 8)
        End Function
        Friend Function Filter_AnisotropicX8_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 8)
        End Function

        Friend Function Filter_AnisotropicX16_Wrap() As SamplerState
            Return Get_Filter(TextureAddressMode.Wrap, TextureAddressMode.Wrap, TextureAddressMode.Wrap, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 16)
        End Function
        Friend Function Filter_AnisotropicX16_Border() As SamplerState
            Return Get_Filter(TextureAddressMode.Border, TextureAddressMode.Border, TextureAddressMode.Border, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 16)
        End Function
        Friend Function Filter_AnisotropicX16_Clamp() As SamplerState
            Return Get_Filter(TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 16)
        End Function
        Friend Function Filter_AnisotropicX16_Mirror() As SamplerState
            Return Get_Filter(TextureAddressMode.Mirror, TextureAddressMode.Mirror, TextureAddressMode.Mirror, TZGlobal.Colors.Get_ColorValue(Color.Black), Comparison.LessEqual, Filter.Anisotropic, 16)
        End Function

        ''' <summary>
        ''' Returns the shared sampler for these settings, creating it on first request. The same
        ''' instance goes to every caller with equal arguments and is disposed by this class, so
        ''' callers must not dispose it themselves.
        ''' </summary>
        Friend Function Get_Filter(ByVal AddressU As TextureAddressMode,
                                    ByVal AddressV As TextureAddressMode,
                                    ByVal AddressW As TextureAddressMode,
                                    ByVal BorderColor As Color4,
                                    ByVal Comparison As Comparison,
                                    ByVal TextureFilter As SlimDX.Direct3D11.Filter,
                                    ByVal MaximumAnisotropy As Integer,
                                    Optional ByVal MaximumLod As Single = Single.MaxValue,
                                    Optional ByVal MinimumLod As Single = Nothing,
                                    Optional ByVal MipLodBias As Single = Nothing) As SamplerState

            ' The key holds all ten arguments, the three LOD values included, so omitting the
            ' optional parameters and passing their default values explicitly give the same key.
            myTuple = (AddressU, AddressV, AddressW, BorderColor, Comparison, TextureFilter, MaximumAnisotropy, (MaximumLod, MinimumLod, MipLodBias))
            If Not list_Filter.ContainsKey(myTuple) Then
                With mFilterDescription
                    .AddressU = AddressU
                    .AddressV = AddressV
                    .AddressW = AddressW
                    .BorderColor = BorderColor
                    .Filter = TextureFilter

                    .ComparisonFunction = Comparison

                    .MaximumAnisotropy = MaximumAnisotropy

                    ' it is a rotine to us change just when we create!!!
                    .MaximumLod = MaximumLod
                    .MinimumLod = MinimumLod
                    .MipLodBias = MipLodBias

                    ' Creation happens before the cache entry is added, so if FromDescription
                    ' throws nothing is stored and a later call with the same settings tries
                    ' again.
                    Dim mReturn As SamplerState = SamplerState.FromDescription(Manager.mEngine.mDev, mFilterDescription)

                    ' The key cannot already be present here because ContainsKey just returned
                    ' False for it.
                    list_Filter.Add(myTuple, mReturn)

                    Return mReturn
                End With
            Else
                ' Cache hit: returns the very object created by the first call with these
                ' settings.
                Return list_Filter(myTuple)
            End If
        End Function

#Region "IDisposable Support"
        ''' <summary>
        ''' Disposes every cached SamplerState, then empties the dictionary and sets it to Nothing,
        ''' so any Get_Filter call after this fails with a NullReferenceException.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then

                ' The loop variable omits the element names, but tuples with the same element
                ' types convert by identity, so it matches the key type. Disposing the values does
                ' not modify the dictionary, so enumerating its keys stays valid.
                For Each typ As (TextureAddressMode, TextureAddressMode, TextureAddressMode, Color4, Comparison, Filter, Integer, (Single, Single, Single)) In list_Filter.Keys
                    list_Filter.Item(typ).Dispose()
                Next

                list_Filter.Clear()
                list_Filter = Nothing

                ' Resets the reused description to its default value.
                mFilterDescription = Nothing
            End If
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode oben in der Überladung "Dispose(ByVal disposing As Boolean)" ein.
            Dispose(True)
            ' The class declares no finalizer, so this call only completes the standard dispose
            ' pattern.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
