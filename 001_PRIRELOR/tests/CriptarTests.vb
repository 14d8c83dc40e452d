' The three encryption classes, reached late-bound: Cls2001Criptar names its error state nErro,
' the other two NumErro.
Public Class CriptarTests
    Private Shared Function Estado(ByVal oCripta As Object) As Integer
        ' VB's If operator only evaluates the branch it picks, so each class is only asked for the
        ' member it has.
        Return If(TypeOf oCripta Is Cls2001Criptar, oCripta.nErro, oCripta.NumErro)
    End Function

    <Theory>
    <InlineData(GetType(cls0000Criptar))>
    <InlineData(GetType(Cls2001Criptar))>
    <InlineData(GetType(cls2004Criptar))>
    Public Sub Criptar_IdaEVolta_DaTextoECodigo(ByVal oTipo As Type)
        Dim oCripta As Object = Activator.CreateInstance(oTipo)
        oCripta.DoEncrypta("Empresa Exemplo, Lda 123", "chave")
        Dim sCripta As String = oCripta.Cripta
        Dim sCodigo As String = oCripta.CodigoSeguranca
        Assert.NotEqual("Empresa Exemplo, Lda 123", sCripta)
        ' The security code is three digits, a hyphen and six digits, or six, a hyphen and three.
        Assert.Matches("^\d{3}-\d{6}$|^\d{6}-\d{3}$", sCodigo)

        ' A new instance makes the decryption depend only on the ciphertext and the key, not on
        ' anything left over from the encryption.
        oCripta = Activator.CreateInstance(oTipo)
        oCripta.DoDescrypta(sCripta, "chave")
        Assert.True(oCripta.Valido)
        Assert.Equal("Empresa Exemplo, Lda 123", oCripta.Texto)
        Assert.Equal(sCodigo, oCripta.CodigoSeguranca)
    End Sub

    <Theory>
    <InlineData(GetType(cls0000Criptar), 3, 2)>
    <InlineData(GetType(Cls2001Criptar), 2, 2)>
    <InlineData(GetType(cls2004Criptar), 2, 2)>
    Public Sub Criptar_VazioOutraChaveOuAlterado_DaoErro(ByVal oTipo As Type, ByVal nOutraChave As Integer, ByVal nAlterado As Integer)
        Dim oCripta As Object = Activator.CreateInstance(oTipo)
        ' A text of blanks is rejected with error 1 by all three classes.
        oCripta.DoEncrypta("   ", "chave")
        Assert.False(oCripta.Valido)
        Assert.Equal(1, Estado(oCripta))

        oCripta.DoEncrypta("Empresa Exemplo, Lda 123", "chave")
        Dim sCripta As String = oCripta.Cripta
        oCripta = Activator.CreateInstance(oTipo)
        oCripta.DoDescrypta(sCripta, "outra")
        Assert.False(oCripta.Valido)
        ' A wrong key gives error 3 in cls0000Criptar and 2 in the other two.
        Assert.Equal(nOutraChave, Estado(oCripta))

        oCripta = Activator.CreateInstance(oTipo)
        ' The character at index 10 is replaced with "B" if it was "A" and with "A" otherwise, so
        ' the ciphertext always changes in one place.
        oCripta.DoDescrypta(sCripta.Substring(0, 10) & If(sCripta(10) = "A"c, "B", "A") & sCripta.Substring(11), "chave")
        Assert.False(oCripta.Valido)
        Assert.Equal(nAlterado, Estado(oCripta))
    End Sub
End Class
