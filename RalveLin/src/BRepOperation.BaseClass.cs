using Microsoft.Win32;
using System.Diagnostics.Contracts;
using System.Security.Cryptography;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    { }
}
