''' <summary>
''' The start: does the component manager's part. Creates WELNONO.&lt;screen class&gt; by name, hands
''' it ScrXmlSchema and ScrXmlCaption (from host/screens/&lt;screen class&gt;.schema.xml and .caption.xml
''' where those files exist), calls the function with the request file's XML and prints the answer (a DataSet as its XML).
''' Usage: host &lt;screen class&gt; &lt;function&gt; &lt;request file&gt; [ctrl event | purpose]
''' FnRtnListItem takes the purpose first and the XML second; every other function takes the
''' XML first and then the control and event. Other parameters get their defaults; a Boolean
''' one (AllowOverride) takes the word True or False from the command where it is given.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: host <screen class> <function> <request file> [ctrl event | purpose]")
            Return 2
        End If
        Dim objType As Type = GetType(WELNONO.BRS.OM.OM_BRSInstrType).Assembly.GetType("WELNONO." & args(0), True)
        Dim objScreen As Object = Activator.CreateInstance(objType)
        Dim strScreens As String = IO.Path.Combine(AppContext.BaseDirectory, "screens", args(0))
        If IO.File.Exists(strScreens & ".schema.xml") Then objScreen.ScrXmlSchema = IO.File.ReadAllText(strScreens & ".schema.xml")
        If IO.File.Exists(strScreens & ".caption.xml") Then objScreen.ScrXmlCaption = IO.File.ReadAllText(strScreens & ".caption.xml")
        Dim strXml As String = IO.File.ReadAllText(args(2))
        Dim lstArgs As New List(Of Object)
        If args(1) = "FnRtnListItem" Then
            lstArgs.Add(If(args.Length > 3, args(3), ""))
            lstArgs.Add(strXml)
        Else
            lstArgs.Add(strXml)
            lstArgs.AddRange(args.Skip(3))
        End If
        Dim objMethod As Reflection.MethodInfo = objType.GetMethod(args(1))
        Dim arrParams() As Reflection.ParameterInfo = objMethod.GetParameters()
        Dim arrCall(arrParams.Length - 1) As Object
        For IT As Integer = 0 To arrParams.Length - 1
            If IT < lstArgs.Count AndAlso arrParams(IT).ParameterType Is GetType(String) Then
                arrCall(IT) = lstArgs(IT)
            ElseIf IT < lstArgs.Count AndAlso arrParams(IT).ParameterType Is GetType(Boolean) Then
                arrCall(IT) = Boolean.Parse(lstArgs(IT))
            ElseIf arrParams(IT).IsOptional Then
                arrCall(IT) = arrParams(IT).DefaultValue
            ElseIf arrParams(IT).ParameterType Is GetType(String) Then
                arrCall(IT) = ""
            Else
                arrCall(IT) = Activator.CreateInstance(arrParams(IT).ParameterType)
            End If
        Next
        Dim objRtn As Object = objMethod.Invoke(objScreen, arrCall)
        If TypeOf objRtn Is String() Then
            Console.WriteLine(objRtn(0))
            Console.WriteLine(objRtn(1))
        ElseIf TypeOf objRtn Is System.Data.DataSet Then
            Console.WriteLine(CType(objRtn, System.Data.DataSet).GetXml())
        Else
            Console.WriteLine(objRtn)
        End If
        Return 0
    End Function
End Module
