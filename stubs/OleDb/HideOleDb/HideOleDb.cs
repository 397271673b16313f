// Build-time tool: HideOleDb <System.Data.dll> <output>. Copies the reference assembly with every type of
// the namespace System.Data.OleDb made non-public, so that the OLE DB stand-in is the only public one.
using System.IO;
using Mono.Cecil;

static class HideOleDb
{
    static int Main(string[] args)
    {
        var resolver = new DefaultAssemblyResolver();
        resolver.AddSearchDirectory(Path.GetDirectoryName(Path.GetFullPath(args[0])));
        var asm = AssemblyDefinition.ReadAssembly(args[0], new ReaderParameters { AssemblyResolver = resolver });
        foreach (var t in asm.MainModule.Types)
            if (t.Namespace == "System.Data.OleDb")
                t.IsPublic = false;
        var tmp = args[1] + "." + System.Diagnostics.Process.GetCurrentProcess().Id + ".tmp";
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(args[1])));
        asm.Write(tmp);
        try { File.Move(tmp, args[1]); }
        catch (IOException) { File.Delete(tmp); } // another build wrote it meanwhile
        return 0;
    }
}
