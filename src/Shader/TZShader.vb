' Wraps one compiled HLSL effect for drawing: construction hands the file to the resource manager
' and registers the instance with the manager, and callers then push values by variable name
' through the SendValue overloads. Each overload fetches its effect variable through a per-name
' cache held in four dictionaries, one per handle kind, and reports every fetch to an engine
' counter. A draw runs Begin, which resolves the technique and returns its pass count, then
' ApplyPass for each index below that count, then Shader_End. Reset empties the caches and the
' resolved technique, and Dispose drops this instance's hold on the HLSL object.
Imports SlimDX.Direct3D11
Imports SlimDX.D3DCompiler
Imports System.Runtime.CompilerServices
Imports System.IO

Imports ValdeNor.Manager
Imports ValdeNor.Debug
Imports ValdeNor.Texture

Namespace Shader
Public Class TZShader
    Implements IDisposable

    ''' <summary>
    ''' Effect holder shared with every Clone; Clone adds a reference, and Dispose releases one and
    ''' then sets this field to Nothing.
    ''' </summary>
    Friend HLSL As Type.HLSL
    ''' <summary>
    ''' Per-name handle caches: a name is looked up in the effect only on its first use, and later
    ''' calls get the stored handle until Reset or Dispose clears the dictionary. The kinds are kept
    ''' apart, so one name can sit in more than one dictionary.
    ''' </summary>
    Dim mEffectHandle As Dictionary(Of String, EffectVariable)
    Dim mEffectConstantHandle As Dictionary(Of String, EffectConstantBuffer)
    Dim mEffectResourceHandle As Dictionary(Of String, EffectResourceVariable)
    Dim mEffectUnorderedAccessHandle As Dictionary(Of String, EffectUnorderedAccessViewVariable)
    private m_Name As String
    ''' <summary>
    ''' Set True as the last step of Init and back to False by the first Dispose, which turns any
    ''' later Dispose into a no-op.
    ''' </summary>
    Friend mLoaded As Boolean
    Dim mInc As Integer
    ''' <summary>
    ''' Nothing until the Technique setter or Begin stores a name.
    ''' </summary>
    Friend mTechnique As String
    ''' <summary>
    ''' Nothing means Begin must resolve the technique again; the Technique setter and Reset both
    ''' force this.
    ''' </summary>
    Friend mEffectTechnique As EffectTechnique
    Friend mEffectPass As EffectPass
    ''' <summary>
    ''' Only Reset in this class sets it to True, and nothing here clears it.
    ''' </summary>
    Friend mNeedResendValue As Boolean = False
    Private ReadOnly Manager As TZManager = TZManager.Instance

    ''' <summary>
    ''' Both public constructors pass True for DebugSearch; only the Friend constructor can pass
    ''' False.
    ''' </summary>
    Public Sub New(Path As String, Name As String)
        ' Shader(HLSL). Recherche automatique par défaut à true et debug true
        Init(Path, Name, true, true)
    End Sub

    Public Sub New(Path As String, Name As String, AutoSearch As Boolean)
        ' Shader(HLSL). Recherche automatique par défaut à true.
        Init(Path, Name, AutoSearch,true)
    End Sub

    Friend Sub New(Path As String, Name As String, AutoSearch As Boolean, DebugSearch As Boolean)
        ' Shader(HLSL). Permet de spécifier la recherche automatique accessible uniquement via le Framework.
        Init(Path, Name, AutoSearch,DebugSearch)
    End Sub

    ' Initialise la class
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Init(Path As String, Name As String, AutoSearch As Boolean, DebugSearch As Boolean)
        ' Load runs before the handle dictionaries exist, and the instance is registered before
        ' mLoaded becomes True, so Loaded stays False until Init has fully finished.
        Manager.mLog.Write("NEW CLASS: SHADER: " & Name, eLogState.Creation)
        Dim FileName As String = System.IO.Path.GetFileName(Path)

        ' Vérifi que le fichier existe, sinon le retrouve.
        Manager.mEngine.File_Exist(Path)

        ' Chargement du HLSL
        Manager.Resources.Load(Path, HLSL, Me, AutoSearch,DebugSearch)

        m_Name = Name
        mEffectHandle = New Dictionary(Of String, EffectVariable)()
        mEffectConstantHandle = New Dictionary(Of String, EffectConstantBuffer)()
        mEffectResourceHandle = New Dictionary(Of String, EffectResourceVariable)()
        mEffectUnorderedAccessHandle = New Dictionary(Of String, EffectUnorderedAccessViewVariable)()
        ' Dispose takes the mShaders entry back out but not the ClassCollector one.
        Manager.ClassCollector.Add(Me)
        Manager.mShaders.Add(Me)
        mLoaded = True
    End Sub

    ' Effectue un reset de la class shader
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Reset()
        ' Each cached name is fetched from the effect again on its next use, and the next Begin
        ' resolves the technique again from mTechnique, which keeps its value.
        mEffectHandle.Clear()
        mEffectConstantHandle.Clear()
        mEffectResourceHandle.Clear()
        mEffectUnorderedAccessHandle.Clear()
        mEffectTechnique = Nothing
        mNeedResendValue = True
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub ApplyAuto()
        HLSL.Sender.Auto_Send()
    End Sub

    ' Effectue un clone de la class Shader
    Public Function Clone() As TZShader
        ' MemberwiseClone is shallow. The copy shares HLSL, the handle dictionaries and the
        ' technique with this instance, so Reset on either one clears the other's handles. The
        ' copy holds its own reference to HLSL, which its Dispose releases.
        Clone = MyBase.MemberwiseClone
        Clone.HLSL.Add_Ref()
    End Function

    ''' <summary>
    ''' Possibilité de changer le nom du shader
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Possibilité de changer le processus technique.
    ''' Exemple: "Reflective", "Reflective_NormalMap". Où les 'Techniques' sont des fonctions HLSL
    ''' </summary>
    Public Property Technique() As String
        Get
            Return mTechnique
        End Get
        Set(ByVal Value As String)
            ' The name is stored and the resolved technique is cleared, so the next Begin
            ' resolves the new name.
            mTechnique = Value
            mEffectTechnique = Nothing
        End Set
    End Property

    ' Return EffectVariable
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function GetHandleVariable(name As String) As EffectVariable
        ' The first request for a name stores whatever the effect returns for it; later requests
        ' skip the effect lookup.
        If Not mEffectHandle.ContainsKey(name) Then
            mEffectHandle.Add(name, HLSL.mEffect.GetVariableByName(name))
        End If

        ' The counter rises on every call, cache hit or not, so it counts sends rather than effect
        ' lookups.
        Manager.mEngine.ShaderVarCall_Add()
        value = mEffectHandle(name)

        Return value
    End Function

    ' Return EffectConstantBuffer
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function GetHandleBuffer(name As String) As EffectConstantBuffer
        If Not mEffectConstantHandle.ContainsKey(name) Then
            mEffectConstantHandle.Add(name, HLSL.mEffect.GetConstantBufferByName(name))
        End If

        Manager.mEngine.ShaderVarCall_Add()

        Return mEffectConstantHandle(name)
    End Function

    ' EffectResourceVariable
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function GetHandleResource(name As String) As EffectResourceVariable
        If Not mEffectResourceHandle.ContainsKey(name) Then
            mEffectResourceHandle.Add(name, HLSL.mEffect.GetVariableByName(name).AsResource())
        End If

        Manager.mEngine.ShaderVarCall_Add()
        Return mEffectResourceHandle(name)
    End Function

    ' EffectUnorderedAccessViewVariable
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function GetHandleUnorder(name As String) As EffectUnorderedAccessViewVariable
        If Not mEffectUnorderedAccessHandle.ContainsKey(name) Then
            mEffectUnorderedAccessHandle.Add(name, HLSL.mEffect.GetVariableByName(name).AsUnorderedAccessView())
        End If

        Manager.mEngine.ShaderVarCall_Add()
        Return mEffectUnorderedAccessHandle(name)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function Begin() As Integer
        ' Démarre le shader
        HLSL.mOnUse = True

        ' Resolution runs only while no technique is cached. Example: with Technique never set,
        ' the first Begin copies the name of technique 0 into mTechnique and resolves it by that
        ' name; later calls only return the pass count.
        If mEffectTechnique Is Nothing Then
            If String.IsNullOrEmpty(mTechnique) Then
                mTechnique = HLSL.mEffect.GetTechniqueByIndex(0).Description.Name
            End If
            mEffectTechnique = HLSL.mEffect.GetTechniqueByName(mTechnique)
        End If

        ' Callers loop ApplyPass over 0 to this count minus 1; a technique with 2 passes makes
        ' indices 0 and 1 valid.
        Return mEffectTechnique.Description.PassCount
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Shader_End()
        ' Termine le shader
        HLSL.mOnUse = False
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub ApplyPass(Index As Integer)
        ' Needs a prior Begin, because mEffectTechnique is Nothing after construction, Reset or a
        ' Technique change. Variables must be set before Apply, since Apply commits them to the
        ' immediate context.
        mEffectPass = mEffectTechnique.GetPassByIndex(Index)
        mEffectPass.Apply(Manager.mEngine.mImmediateContext)
        Manager.mEngine.ShaderCall_Add()
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub InputLayout(myInputLayout As InputLayout)
        Manager.mEngine.mImmediateContext.InputAssembler.InputLayout = myInputLayout
    End Sub


    Friend ReadOnly Property Signature() As ShaderSignature
        Get
            ' Always reads the first pass of the first technique, whatever Technique is set to,
            ' and does not need Begin to have run.
            Return HLSL.mEffect.GetTechniqueByIndex(0).GetPassByIndex(0).Description.Signature 
        End Get
    End Property

    ' Retourne True/False si le shader est chargé ou pas
    Public ReadOnly Property Loaded() As Boolean
        Get
            ' This is True only when the effect has finished loading without failure and Init has
            ' completed. After Dispose, HLSL is Nothing and this returns False.
            If HLSL Is Nothing Then Return False
            If Not HLSL.Loaded Then Return False
            If HLSL.Load_Failed Then Return False
            If HLSL.OnLoad Then Return False
            Return mLoaded
        End Get
    End Property


    ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% Primary Type %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% '
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Integer)
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Integer())
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Single)
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Single())
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub


    ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% Color Type %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% '
    ''' <summary>
    ''' Send Color to Shader
    ''' </summary>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, value As SlimDX.Color4)
        GetHandleVariable(name).AsVector().[Set](value)
    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, value As SlimDX.Color4())
        GetHandleVariable(name).AsVector().[Set](value)
    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, Value As System.Drawing.Color)
        ' A single Drawing.Color is converted with CType to Color4; the array overload leaves the
        ' conversion to TZGlobal.Colors.
        GetHandleVariable(name).AsVector().[Set](CType(Value, SlimDX.Color4))
    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, Value As System.Drawing.Color())
        GetHandleVariable(name).AsVector().[Set](TZGlobal.Colors.Get_vec4FromColor(Value))
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Matrix)
        GetHandleVariable(name).AsMatrix().SetMatrix(value.mMatrix)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Matrix())
        ' Each wrapper's mMatrix is copied out so the whole array goes up in one SetMatrixArray
        ' call; an empty input gives a zero-length array, because the upper bound is -1.
        Dim tabmatrix As SlimDX.Matrix() = New SlimDX.Matrix(value.Length - 1) {}

        For g As Integer = 0 To value.Length - 1
            tabmatrix(g) = value(g).mMatrix
        Next
        GetHandleVariable(name).AsMatrix().SetMatrixArray(tabmatrix)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Boolean)
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Boolean())
        GetHandleVariable(name).AsScalar().[Set](value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector2)
        GetHandleVariable(name).AsVector().[Set](value.mVector2)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector2())
        ' Each Vector2 is widened to a Vector4 with Z 0 and W 1 so the array can go through the
        ' Vector4 Set; for example, (3, 4) is sent as (3, 4, 0, 1).
        Dim fakevec As SlimDX.Vector4() = New SlimDX.Vector4(value.Length - 1) {}

        For g As Integer = 0 To value.Length - 1
            fakevec(g) = New SlimDX.Vector4(value(g).X, value(g).Y, 0.0F, 1.0F)
        Next
        GetHandleVariable(name).AsVector().[Set](fakevec)
    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector4)
        GetHandleVariable(name).AsVector().[Set](value.mVector4)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector4())
        Dim fakevec As SlimDX.Vector4() = New SlimDX.Vector4(value.Length - 1) {}

        For g As Integer = 0 To value.Length - 1
            fakevec(g) = New SlimDX.Vector4(value(g).X, value(g).Y, value(g).Z, value(g).W)
        Next
        GetHandleVariable(name).AsVector().[Set](fakevec)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector3)
        GetHandleVariable(name).AsVector().[Set](value.mVector3)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As Vector3())
        ' Each Vector3 gets W 1, so (1, 2, 3) is sent as (1, 2, 3, 1); the loop counter here is
        ' the mInc field, so this overload changes it.
        Dim fakevec As SlimDX.Vector4() = New SlimDX.Vector4(value.Length - 1) {}

        For mInc = 0 To value.Length - 1
            fakevec(mInc) = New SlimDX.Vector4(value(mInc).X, value(mInc).Y, value(mInc).Z, 1.0F)
        Next
        GetHandleVariable(name).AsVector().[Set](fakevec)
    End Sub

    ''' <summary>
    ''' Envoi une texture au Shader.
    ''' </summary>
    ''' <param name="Name">Nom de la variable dans le HLSL. Exemple: "TEXTURE_DIFFUSE"</param>
    ''' <param name="Value">La texture</param> 
    ''' <remarks>Fonction auto send</remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub SendValue(name As String, value As TZTexture)
        ' A Nothing or not yet loaded texture is skipped without notice, and the variable keeps
        ' the resource it held before. The texture counter rises only when a resource is actually
        ' set.
        If value IsNot Nothing Then
            If value.Loaded Then
                GetHandleResource(name).AsResource().SetResource(value.Texture.ShaderResource)
                manager.mEngine.TexCall_Add()
            End If
        End If
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, index As Integer, value As SlimDX.Direct3D11.SamplerState)
        ' Index picks the slot in the sampler variable. Samplers go through the general variable
        ' cache, not the resource cache.
        GetHandleVariable(name).AsSampler().SetSamplerState(index, value)
    End Sub

    ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% Graphics Buffers %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% '
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, value As SlimDX.Direct3D11.Buffer)
        ' Send Default Value
        GetHandleBuffer(name).AsConstantBuffer().ConstantBuffer = value
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, value As SlimDX.Direct3D11.UnorderedAccessView)
        ' Uses the unordered access cache, which is kept apart from the resource cache used by the
        ' texture and shader resource overloads.
        GetHandleUnorder(name).AsUnorderedAccessView().SetView(value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub SendValue(name As String, value As SlimDX.Direct3D11.ShaderResourceView)
        ' Unlike the TZTexture overload, this sets a raw view with no Nothing or Loaded check and
        ' does not raise the texture counter.
        GetHandleResource(name).AsResource().SetResource(value)
    End Sub
    ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% Functions %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%% '

    Dim value As EffectVariable


#Region "IDisposable Support"
    ''' <summary>
    ''' Work happens only when disposing is True and mLoaded is still True. Afterwards HLSL is
    ''' Nothing, so a later SendValue, Begin or Signature call throws.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            If mLoaded = True Then
                mLoaded = False

                Manager.mLog.Write("DISPOSE CLASS TZShader (" & m_Name & ")", eLogState.Destruction)

                ' Removal goes by the current Name, so a rename through the Name property changes
                ' which entry is looked for; an entry held by another shader of that name stays.
                If Manager.mShaders.GetShader(Name) Is Me Then Manager.mShaders.RemoveOnly(Name)

                ' Clear empties the shared dictionary objects themselves, so a clone made earlier
                ' loses its cached handles as well.
                mEffectHandle.Clear()
                mEffectHandle = Nothing

                mEffectConstantHandle.Clear()
                mEffectConstantHandle = Nothing

                mEffectResourceHandle.Clear()
                mEffectResourceHandle = Nothing

                mEffectUnorderedAccessHandle.Clear()
                mEffectUnorderedAccessHandle = Nothing

                ' Each clone reaches this once, matching the Add_Ref made for it in Clone.
                HLSL.Release()
                HLSL = Nothing
            End If

        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
