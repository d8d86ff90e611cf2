' Stands in for the integrator host, which can't be had: it loads the integrators of
' NorleVioHex.dll beside it and installs or uninstalls them, each dependency first.
'   HelmTools.exe install|uninstall MAIN_PANEL SHARED_PANEL [ID ...]
Public Module Host

    Public Function Main(ByVal Args As String()) As Integer
        Dim All As New Dictionary(Of String, Intergrator)
        For Each t As Type In Assembly.Load("NorleVioHex").GetTypes()
            If Not t.IsAbstract AndAlso GetType(Intergrator).IsAssignableFrom(t) Then
                Dim x As Intergrator = Activator.CreateInstance(t)
                All.Add(x.ID, x)
            End If
        Next
        If Args.Length < 3 OrElse (Args(0) <> "install" AndAlso Args(0) <> "uninstall") OrElse Not Args.Skip(3).All(AddressOf All.ContainsKey) Then
            Console.Error.WriteLine("usage: HelmTools.exe install|uninstall MAIN_PANEL SHARED_PANEL [ID ...]")
            Return 1
        End If
        Dim Named As List(Of String) = If(Args.Length > 3, Args.Skip(3).ToList(), All.Keys.ToList())
        Dim Order As New List(Of Intergrator)
        For Each ID As String In Named
            AddWithDeps(All(ID), All, Order)
        Next
        If Args(0) = "uninstall" Then
            ' Dependents go first, and only the integrators named are taken out.
            Order.Reverse()
            Order = Order.Where(Function(x) Named.Contains(x.ID)).ToList()
        End If
        For Each x As Intergrator In Order
            Console.WriteLine(x.Title)
            ' A full path, as Mono maps backslashes only in those.
            Dim CPPath As String = Path.GetFullPath(If(TypeOf x Is MainIntergrator, Args(1), Args(2)))
            If Args(0) = "install" Then x.Install(CPPath) Else x.Uninstall(CPPath)
        Next
        Return 0
    End Function

    Private Sub AddWithDeps(ByVal x As Intergrator, ByVal All As Dictionary(Of String, Intergrator), ByVal Order As List(Of Intergrator))
        If Order.Contains(x) Then Return
        For Each ID As String In x.Deps
            AddWithDeps(All(ID), All, Order)
        Next
        Order.Add(x)
    End Sub

End Module
