' STAND-IN: the CNC controller's communication library is a device driver that cannot be had here.
' This class keeps the variables in memory, so what is written is read back; a bit variable is a
' bit of the short variable at the same address. It talks to no machine.
Namespace NC
    Public Class NC_generic
        Private ReadOnly m_ShortVars As New Dictionary(Of Integer, Short)
        Private ReadOnly m_DoubleVars As New Dictionary(Of Integer, Double)

        Public Function ReadShortVar(ByVal nVarAddr As Integer, ByRef nResult As Short, ByVal nOption As Integer) As Boolean
            m_ShortVars.TryGetValue(nVarAddr, nResult)
            Return True
        End Function

        Public Function ReadBitVar(ByVal nVarAddr As Integer, ByVal nBit As Integer, ByRef bResult As Boolean, ByVal nOption As Integer) As Boolean
            Dim nValue As Short = 0
            ReadShortVar(nVarAddr, nValue, nOption)
            bResult = (nValue And (1 << nBit)) <> 0
            Return True
        End Function

        Public Function ReadDoubleVar(ByVal nVarAddr As Integer, ByRef dResult As Double, ByVal nOption As Integer) As Boolean
            m_DoubleVars.TryGetValue(nVarAddr, dResult)
            Return True
        End Function

        Public Function WriteShortVar(ByVal nVarAddr As Integer, ByVal nValue As Short, ByVal nOption As Integer) As Boolean
            m_ShortVars(nVarAddr) = nValue
            Return True
        End Function

        Public Function WriteBitVar(ByVal nVarAddr As Integer, ByVal nBit As Integer, ByVal bValue As Boolean, ByVal nOption As Integer) As Boolean
            Dim nWord As Short = 0
            ReadShortVar(nVarAddr, nWord, nOption)
            Dim nValue As Integer = nWord
            If bValue Then nValue = nValue Or (1 << nBit) Else nValue = nValue And Not (1 << nBit)
            nValue = nValue And &HFFFF
            If nValue > Short.MaxValue Then nValue -= &H10000
            m_ShortVars(nVarAddr) = CShort(nValue)
            Return True
        End Function

        Public Function WriteDoubleVar(ByVal nVarAddr As Integer, ByVal dValue As Double, ByVal nOption As Integer) As Boolean
            m_DoubleVars(nVarAddr) = dValue
            Return True
        End Function
    End Class
End Namespace
