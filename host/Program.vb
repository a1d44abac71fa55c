''' <summary>
''' The start: does the component manager's part. Creates WELNONO.&lt;screen class&gt; by name, hands
''' it ScrXmlSchema and ScrXmlCaption (from host/screens/&lt;screen class&gt;.schema.xml and .caption.xml
''' where those files exist), calls the function with the request file's XML and prints the answer (a DataSet as its XML).
''' Usage: host &lt;screen class&gt; &lt;function&gt; &lt;request file&gt; [ctrl event | purpose]
''' FnRtnListItem takes the purpose first and the XML second; every other function takes the
''' XML first and then the control and event. A Boolean parameter (AllowOverride) takes the word
''' True or False from the command where it is given (the file's text goes to a String parameter
''' only); a DataSet parameter gets the request's DataSet; other parameters get their defaults. A
''' ByRef parameter gets what one of its element type gets, and is printed after the answer. A
''' function whose first parameter is the unique ID (strunqid) gets the file's text as that ID,
''' with a connection opened under it for the call. Calls joined by "+" run on one screen object.
''' </summary>
Module Program
    Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon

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
        ' Calls joined by "+" run one after another on the same screen object, as the component
        ' manager keeps it for a session: host <screen class> <function> <file> [args] + <function> <file> [args] ...
        Dim lstCalls As New List(Of String()) From {New String() {args(0)}}
        For Each strArg As String In args.Skip(1)
            If strArg = "+" Then lstCalls.Add(New String() {args(0)}) Else lstCalls(lstCalls.Count - 1) = lstCalls(lstCalls.Count - 1).Append(strArg).ToArray()
        Next
        For Each arrCall1() As String In lstCalls
            args = arrCall1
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
                ' A ByRef parameter gets what a parameter of its element type gets.
                Dim objParType As Type = If(arrParams(IT).ParameterType.IsByRef, arrParams(IT).ParameterType.GetElementType(), arrParams(IT).ParameterType)
                Dim blnArg As Boolean
                If IT < lstArgs.Count AndAlso objParType Is GetType(String) Then
                    arrCall(IT) = lstArgs(IT)
                ElseIf IT < lstArgs.Count AndAlso objParType Is GetType(Boolean) AndAlso Boolean.TryParse(CStr(lstArgs(IT)), blnArg) Then
                    arrCall(IT) = blnArg
                ElseIf objParType Is GetType(System.Data.DataSet) Then
                    Dim ds As System.Data.DataSet = Nothing, ColnEntVar() As Collection = Nothing
                    Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, "")
                    arrCall(IT) = ds
                ElseIf arrParams(IT).IsOptional Then
                    arrCall(IT) = arrParams(IT).DefaultValue
                ElseIf objParType Is GetType(String) Then
                    arrCall(IT) = ""
                ElseIf Not objParType.IsArray Then
                    arrCall(IT) = Activator.CreateInstance(objParType)
                End If
            Next
            ' A function that takes the caller's unique ID first (FuncGenAcctID) runs on the connection
            ' of that ID, which the component manager opens: the file holds the ID.
            Dim strUnqID As String = Nothing
            If arrParams.Length > 0 AndAlso String.Equals(arrParams(0).Name, "strunqid", StringComparison.OrdinalIgnoreCase) Then
                strUnqID = strXml.Trim()
                arrCall(0) = strUnqID
                objDA.FuncCreateConnection(strUnqID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
            End If
            Dim objRtn As Object
            Try
                objRtn = objMethod.Invoke(objScreen, arrCall)
            Finally
                If strUnqID IsNot Nothing Then objDA.FuncCloseConnection(strUnqID)
            End Try
            If TypeOf objRtn Is String() Then
                Console.WriteLine(objRtn(0))
                Console.WriteLine(objRtn(1))
            ElseIf TypeOf objRtn Is System.Data.DataSet Then
                Console.WriteLine(CType(objRtn, System.Data.DataSet).GetXml())
            Else
                Console.WriteLine(objRtn)
            End If
            ' What a function hands back through a ByRef parameter follows its answer.
            For IT As Integer = 0 To arrParams.Length - 1
                If Not arrParams(IT).ParameterType.IsByRef Then Continue For
                If TypeOf arrCall(IT) Is System.Data.DataSet Then Console.WriteLine(CType(arrCall(IT), System.Data.DataSet).GetXml())
                If TypeOf arrCall(IT) Is String Then Console.WriteLine(arrCall(IT))
            Next
        Next
        Return 0
    End Function
End Module
