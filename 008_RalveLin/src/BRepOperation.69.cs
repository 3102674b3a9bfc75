using Microsoft.Win32;
using System.Diagnostics.Contracts;
using System.Security.Cryptography;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public class BRepOperation : OctTree<BRepItem>
    { }
}
