/*
 * Runs a linear static analysis of trusses or frames built from two-node members in 2D or 3D, and
 * hands problems carrying a Beam to BeamAnalysis2D or BeamAnalysis3D. Solve validates the input
 * and may first replace the model with MakeSimpleBeam's three-node beam. It builds each member's
 * local stiffness, transformation and fixed-end load, then scatters them into one global system
 * together with the nodal loads and supports from Conditions. It solves the free part by Cholesky.
 * The per-member local matrices are kept in member order and reused for end forces.
 */
using MathNet.Numerics.LinearAlgebra;

namespace RalveLin.Analysis;

public static class MemberSolver
{
 /// <summary>単純支持梁・中央集中荷重を、2本の部材で表した部材モデルを作る。</summary>
 public static void MakeSimpleBeam(MemberProblem p)
 {
  double length = p.Section.Length;
  if (!double.IsFinite(length) || length <= 0) throw new ArgumentException("梁の長さは正の数にしてください。");
  p.Truss = false; p.SimpleBeam = true;
  // For a length of 2000 the nodes sit at x = 0, 1000 and 2000. The point load acts downward on
  // the middle node, node 0 is pinned including twist, and node 2 is a roller in Y and Z.
  p.Points=new[]{new double[3],new[]{length/2,0,0},new[]{length,0,0}};
  p.Members=new[]{new[]{0,1},new[]{1,2}};
  p.Conditions=new(){new MemberNodeCondition{Node=0,FixX=true,FixY=true,FixZ=true,FixRX=true},
   new MemberNodeCondition{Node=1,FY=-p.Section.PointLoad},new MemberNodeCondition{Node=2,FixY=true,FixZ=true}};
 }

 public static MemberResult Solve(MemberProblem problem, CancellationToken token = default)
 {
  if (problem.Beam is not null)
   return problem.Dimension == 3 ? BeamAnalysis3D.Solve(problem, token) : BeamAnalysis2D.Solve(problem, token);
  var p=problem; p.Material.Validate(); var c=p.Section;
  if (p.Dimension is not (2 or 3)) throw new ArgumentException("次元が不正です。");
  if (!double.IsFinite(c.Area)||c.Area<=0||!double.IsFinite(c.RotationDegrees)) throw new ArgumentException("断面積・回転角を確認してください。");
  if ((!p.Truss || p.SimpleBeam) && (p.Dimension==2 ? new[]{c.Iz}:new[]{c.Iy,c.Iz,c.Torsion}).Any(v=>!double.IsFinite(v)||v<=0))
   throw new ArgumentException("断面二次モーメント・ねじり定数は正の数にしてください。");
  if (p.SimpleBeam)
  {
   if (!double.IsFinite(c.PointLoad) || !double.IsFinite(c.UniformLoad)) throw new ArgumentException("荷重の値を確認してください。");
   MakeSimpleBeam(p);
  }
  if (p.Points.Length==0||p.Members.Length==0||p.Points.Any(v=>v.Length!=3||v.Any(x=>!double.IsFinite(x))))
   throw new ArgumentException("部材と節点を設定してください。");
  // nd is the number of unknowns per node: d translations for a truss, 3 for a 2D frame (ux, uy,
  // rz) and 6 for a 3D frame. A 3D frame with 401 nodes therefore exceeds the 2400 limit.
  int d=p.Dimension, nd=p.Truss?d:d==2?3:6, size=nd*p.Points.Length;
  if (size>2400) throw new ArgumentException("現在の部材解析は2400自由度までです。部材数を減らしてください。");
  if (d==2 && p.Points.Max(v=>v[2])-p.Points.Min(v=>v[2])>1e-7)
   throw new ArgumentException("2D部材はモデルXY平面と平行な同一平面上に配置してください。");
  var k=Matrix<double>.Build.Dense(size,size); var f=Vector<double>.Build.Dense(size);
  var kes=new List<Matrix<double>>(); var lts=new List<Matrix<double>>();var furens=new List<Vector<double>>();
  foreach (var m in p.Members)
  {
   token.ThrowIfCancellationRequested();
   if (m.Length!=2||m.Any(i=>i<0||i>=p.Points.Length)) throw new ArgumentException("部材の節点番号が不正です。");
   var v=p.Points[m[1]].Zip(p.Points[m[0]],(a,b)=>a-b).ToArray();
   double len=Math.Sqrt(v.Sum(x=>x*x)); if (len<1e-9) throw new ArgumentException("長さ0の部材があります。");
   var ke=Matrix<double>.Build.Dense(2*nd,2*nd); var lt=Matrix<double>.Build.DenseIdentity(2*nd);
   var fu=Vector<double>.Build.Dense(2*nd);
   void stiff(int a,int b,double value) { ke[a,a]+=value;ke[b,b]+=value;ke[a,b]-=value;ke[b,a]-=value; }
   void bm(int[] ids,double ei,double sign)
   {
    // 各端にたわみ w と回転角 θ を持つ三次梁要素の曲げ剛性。
    double l=len; var e=new[,]{
     {12,6*l,-12,6*l},{6*l,4*l*l,-6*l,2*l*l},{-12,-6*l,12,-6*l},{6*l,2*l*l,-6*l,4*l*l}};
    // Rotation rows and columns are multiplied by sign, so -1 flips only the translation-rotation
    // coupling terms; this form is used for the Iy bending below.
    var g=new[]{1,sign,1,sign};
    for(int i=0;i<4;i++)for(int j=0;j<4;j++)ke[ids[i],ids[j]]+=ei/(l*l*l)*e[i,j]*g[i]*g[j];
   }
   // Truss members are assembled directly in global axes as EA/L times the direction-cosine
   // products. These are positive between DOFs of the same end and negative across ends, and lt
   // stays the identity.
   if (p.Truss) for(int i=0;i<2;i++)for(int j=0;j<2;j++)for(int a=0;a<d;a++)for(int b=0;b<d;b++)
     ke[i*nd+a,j*nd+b]=(i==j?1:-1)*p.Material.YoungModulus*c.Area/len*v[a]*v[b]/(len*len);
   else
   {
    stiff(0,nd,p.Material.YoungModulus*c.Area/len);
    if (d==2)
    {
     double cx=v[0]/len,cy=v[1]/len;
     for(int n=0;n<2;n++){int o=n*nd;lt[o,o]=cx;lt[o,o+1]=cy;lt[o+1,o]=-cy;lt[o+1,o+1]=cx;}
     // Local DOFs 1,2 and 4,5 are the transverse displacement and rotation at each end; the
     // rotation rows of lt stay at identity.
     bm(new[]{1,2,4,5},p.Material.YoungModulus*c.Iz,1);
    }
    else
    {
     // 3Dの局所座標系。断面の回転角で局所y・z軸を回す。
     var axis=v.Select(x=>x/len).ToArray();var sub=Math.Abs(axis[2])<.9?new[]{0,0,1.0}:new[]{0,1.0,0};
     var y=Cross(sub,axis);var norm=Math.Sqrt(y.Sum(t=>t*t));y=y.Select(t=>t/norm).ToArray();
     var z=Cross(axis,y);var angle=c.RotationDegrees*Math.PI/180;
     var y2=y.Select((t,i)=>t*Math.Cos(angle)+z[i]*Math.Sin(angle)).ToArray();var z2=Cross(axis,y2);
     // lt becomes block-diagonal, with the same 3×3 direction cosines applied to the translations
     // and rotations at both ends.
     var b=new[]{axis,y2,z2};lt.Clear();for(int n=0;n<4;n++)for(int row=0;row<3;row++)for(int s=0;s<3;s++)lt[n*3+row,n*3+s]=b[row][s];
     stiff(3,nd+3,p.Material.YoungModulus/(2*(1+p.Material.PoissonRatio))*c.Torsion/len);
     // Iz couples uy and rz at both ends, while Iy couples uz and ry with the opposite coupling
     // sign.
     bm(new[]{1,5,7,11},p.Material.YoungModulus*c.Iz,1);
     bm(new[]{2,4,8,10},p.Material.YoungModulus*c.Iy,-1);
    }
    if(p.SimpleBeam)
    {
     // 下向き分布荷重wの等価節点荷重は -wL/2 と ∓wL²/12。
     double cy=-c.UniformLoad;int rot=d==2?2:5;
     fu[1]=fu[nd+1]=cy*len/2;fu[rot]=cy*len*len/12;fu[nd+rot]=-cy*len*len/12;
    }
    foreach (var w in p.DistributedLoads??[])
     if(w.Member==kes.Count)
     {
      if(d!=2||!double.IsFinite(w.Start)||!double.IsFinite(w.End))throw new ArgumentException("分布荷重が不正です。");
      var eq=BeamAnalysis2D.EquivalentLoad(len,w.Start,w.End);
      for(int q=0;q<6;q++)fu[q]+=eq[q];
     }
   }
   kes.Add(ke);lts.Add(lt);furens.Add(fu);
   // Global contributions are ltᵀ·ke·lt and ltᵀ·fu. Local index i maps to node m[i/nd], component
   // i%nd.
   var kg=lt.TransposeThisAndMultiply(ke*lt);var fg=lt.TransposeThisAndMultiply(fu);
   for(int i=0;i<2*nd;i++){int I=m[i/nd]*nd+i%nd;f[I]+=fg[i];for(int j=0;j<2*nd;j++){int J=m[j/nd]*nd+j%nd;k[I,J]+=kg[i,j];}}
  }
  var fix=new HashSet<int>();
  foreach (var cdn in p.Conditions)
  {
   if(cdn.Node<0||cdn.Node>=p.Points.Length)throw new ArgumentException("条件の節点番号が範囲外です。");
   var b=p.Truss?new[]{cdn.FixX,cdn.FixY,cdn.FixZ}:d==2?new[]{cdn.FixX,cdn.FixY,cdn.FixRZ}:new[]{cdn.FixX,cdn.FixY,cdn.FixZ,cdn.FixRX,cdn.FixRY,cdn.FixRZ};
   var load=p.Truss?new[]{cdn.FX,cdn.FY,cdn.FZ}:d==2?new[]{cdn.FX,cdn.FY,cdn.MZ}:new[]{cdn.FX,cdn.FY,cdn.FZ,cdn.MX,cdn.MY,cdn.MZ};
   if(load.Any(v=>!double.IsFinite(v)))throw new ArgumentException("節点荷重が不正です。");
   for(int i=0;i<nd;i++)
   {
    if(b[i])fix.Add(cdn.Node*nd+i);
    // Loads are added even at fixed DOFs, where they are subtracted again in the reaction k·u−f.
    f[cdn.Node*nd+i]+=load[i];
   }
  }
  var free=Enumerable.Range(0,size).Where(i=>!fix.Contains(i)).ToArray();var u=Vector<double>.Build.Dense(size);
  if(fix.Count==0)throw new ArgumentException("支点・固定条件を設定してください。");
  if(free.Length>0)
  {
   var A=Matrix<double>.Build.Dense(free.Length,free.Length,(i,j)=>k[free[i],free[j]]);
   var b=Vector<double>.Build.Dense(free.Length,i=>f[free[i]]);
   // Cholesky needs the reduced stiffness to be positive definite. A mechanism or a missing
   // support makes it fail, and that failure is reported as instability.
   try{var sol=A.Cholesky().Solve(b);for(int i=0;i<free.Length;i++)u[free[i]]=sol[i];}
   catch(Exception ex) when(ex is ArgumentException or InvalidOperationException)
   {throw new InvalidOperationException("部材が不安定、または拘束が不足しています。支点と部材の接続を確認してください。",ex);}
  }
  token.ThrowIfCancellationRequested();
  // At free DOFs k·u−f should vanish, so its norm relative to the load norm measures the solution
  // error; at fixed DOFs it holds the support reactions. The 1e-30 floor avoids dividing by zero
  // when the model is unloaded.
  var reaction=k*u-f; double residual=Math.Sqrt(free.Sum(i=>reaction[i]*reaction[i]))/Math.Max(f.L2Norm(),1e-30);
  if(!double.IsFinite(residual)||residual>1e-8)throw new InvalidOperationException("部材解析の精度条件を満たしませんでした。");
  var r=new MemberResult{RelativeResidual=residual,Displacements=new double[p.Points.Length][],Reactions=new double[p.Points.Length][],EndForces=new double[p.Members.Length][]};
  for(int i=0;i<p.Points.Length;i++){r.Displacements[i]=u.Skip(i*nd).Take(nd).ToArray();r.Reactions[i]=reaction.Skip(i*nd).Take(nd).ToArray();}
  for(int e=0;e<p.Members.Length;e++)
  {
   var m=p.Members[e];var local=Vector<double>.Build.Dense(2*nd,i=>u[m[i/nd]*nd+i%nd]);
   if(p.Truss)
   {
    var v=p.Points[m[1]].Zip(p.Points[m[0]],(a,b)=>a-b).ToArray();double ll=Math.Sqrt(v.Sum(x=>x*x));double a=0;
    // Axial force is EA/L times the elongation projected on the member axis. EndForces stores the
    // force and force/area.
    for(int q=0;q<d;q++)a+=p.Material.YoungModulus*c.Area/ll*(local[nd+q]-local[q])*v[q]/ll;
    r.EndForces[e]=new[]{a,a/c.Area};
   }
   else r.EndForces[e]=(kes[e]*(lts[e]*local)-furens[e]).ToArray();
  }
  // Only translations enter the maximum displacement; rotations are skipped.
  double maxv=r.Displacements.Max(v=>Math.Sqrt(v.Take(d).Sum(x=>x*x)));
  r.Summary=$"最大節点変位 {maxv:G6} mm　{p.Members.Length}部材　残差 {residual:G3}";
  return r;
 }
 internal static double[] Cross(double[] a,double[] b)=>[a[1]*b[2]-a[2]*b[1],a[2]*b[0]-a[0]*b[2],a[0]*b[1]-a[1]*b[0]];
}
