Imports System.Reflection

''' <summary>
''' The point-of-sale program's part: the program's set-up, then one public method of one of its
''' forms called with the command line's arguments, e.g.
''' LorraTix.Example.exe frmTM88 PrintCheckS1 TM88 C0001 False
''' It prints what the method returned and the values of its ByRef arguments.
''' </summary>
Module Example
    <STAThread>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: LorraTix.Example FORM METHOD [ARG ...]  (FORM: frmTM88, frmANumKey, fmANumKey)")
            Return 2
        End If
        If Not LorraTix.Program.InitProgram() Then Return 1
        Dim f As Object = Activator.CreateInstance(GetType(LorraTix.Program).Assembly.GetType("LorraTix." & args(0), True))
        Dim n As Integer = args.Length - 2
        Dim m As MethodInfo = f.GetType().GetMethods().First(Function(x) x.Name = args(1) AndAlso
            x.GetParameters().Length >= n AndAlso x.GetParameters().Count(Function(p) Not p.IsOptional) <= n)
        Dim ps() As ParameterInfo = m.GetParameters()
        Dim vals(ps.Length - 1) As Object
        For i As Integer = 0 To ps.Length - 1
            Dim t As Type = If(ps(i).ParameterType.IsByRef, ps(i).ParameterType.GetElementType(), ps(i).ParameterType)
            vals(i) = If(i < n, Convert.ChangeType(args(i + 2), t), ps(i).DefaultValue)
        Next
        Dim r As Object = m.Invoke(f, vals)
        Console.WriteLine(m.Name & " returned: " & If(r, "(nothing)").ToString())
        For i As Integer = 0 To ps.Length - 1
            If ps(i).ParameterType.IsByRef Then Console.WriteLine(ps(i).Name & " = " & If(vals(i), "(nothing)").ToString())
        Next
        Return 0
    End Function
End Module
