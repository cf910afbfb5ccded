' Stand-in of the CAD program itself (BricsCAD): the host that loads a plug-in and runs its commands
' in a new empty drawing, then prints the drawing in place of a screen.
Namespace Bricscad

    Public Module Host

        ''' <summary>
        ''' Bricscad.exe &lt;plug-in dll&gt; &lt;command&gt;...: runs each command as the CAD program does
        ''' (the method marked with that CommandMethod name; an instance method on a new instance of its
        ''' class), then prints the layers and the model-space entities.
        ''' </summary>
        <STAThread>
        Public Function Main(Args As String()) As Integer
            If Args.Length < 1 Then
                Console.Error.WriteLine("Usage: Bricscad.exe <plug-in dll> <command>...")
                Return 2
            End If
            Dim Doc As ApplicationServices.Document = ApplicationServices.Application.DocumentManager.Add("")
            Dim PlugIn As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(Args(0)))
            Dim Commands = From T In PlugIn.GetTypes From M In T.GetMethods
                           Let A = CType(Attribute.GetCustomAttribute(M, GetType(Teigha.Runtime.CommandMethodAttribute)), Teigha.Runtime.CommandMethodAttribute)
                           Where A IsNot Nothing Select A.GlobalName, M
            For Each Name As String In Args.Skip(1)
                Dim Command = Commands.FirstOrDefault(Function(C) String.Equals(C.GlobalName, Name, StringComparison.OrdinalIgnoreCase))
                If Command Is Nothing Then
                    Console.Error.WriteLine("Unknown command: " & Name)
                    Return 1
                End If
                Console.WriteLine("Command: " & Command.GlobalName)
                Command.M.Invoke(If(Command.M.IsStatic, Nothing, Activator.CreateInstance(Command.M.DeclaringType)), Nothing)
            Next
            PrintDrawing(Doc.Database)
            Return 0
        End Function

        ''' <summary>The layers (name, colour, linetype, lineweight), then a line per model-space entity.</summary>
        Public Sub PrintDrawing(Db As Database)
            Console.WriteLine()
            For Each Id As ObjectId In CType(Db.LayerTableId.Obj, SymbolTable)
                Dim Layer As LayerTableRecord = CType(Id.Obj, LayerTableRecord)
                Console.WriteLine("LAYER " & Layer.Name & " color " & Layer.Color.ToString & " linetype " &
                                  CType(Layer.LinetypeObjectId.Obj, SymbolTableRecord).Name & " lineweight " & Layer.LineWeight.ToString)
            Next
            Dim ModelSpace As ObjectId = CType(Db.BlockTableId.Obj, SymbolTable)(BlockTableRecord.ModelSpace)
            For Each Id As ObjectId In CType(ModelSpace.Obj, BlockTableRecord)
                Dim Ent As Entity = CType(Id.Obj, Entity)
                Dim Line As String = Ent.DxfName & " layer " & Ent.Layer & " color " & Ent.Color.ToString & " linetype " & Ent.Linetype &
                    " lineweight " & Ent.LineWeight.ToString & ": " & Ent.Describe()
                If Ent.XData IsNot Nothing Then Line &= " xdata " & String.Join("; ", Ent.XData.Select(Function(V) CStr(V.Value)))
                Console.WriteLine(Line)
            Next
        End Sub

    End Module

End Namespace
