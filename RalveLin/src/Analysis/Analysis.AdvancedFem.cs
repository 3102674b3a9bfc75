/*
 * Builds and solves the reduced symmetric linear systems of a finite-element analysis, turns
 * linear tetrahedral meshes into 10-node quadratic ones, and serves the frames of a transient heat
 * result for display and CSV export. AnalysisSparseSystem drops prescribed degrees of freedom and
 * may reorder the rest. It stores the matrix, diagonally scaled on both sides, in row-sorted
 * compressed form. Solve then either passes it to AnalysisNativeLinear.Run or runs preconditioned
 * conjugate gradients with an incomplete Cholesky factor kept between calls.
 * AnalysisTetrahedron.Convert gives each shared edge a single midside node and fixes element
 * orientation, while Shape and BoundaryWeights give interpolation values and face load weights.
 * AnalysisThermalHistory keeps one temperature range over all frames and a small per-frame cache,
 * and computes element heat flux lazily from gradient operators it builds once.
 */
using System.Diagnostics;
using MathNet.Numerics.LinearAlgebra.Double;

namespace RalveLin.Analysis;

internal sealed class AnalysisSparseSystem {
 /// <summary>
 /// Equality is plain long equality; the hash folds the high and low 32-bit halves of the key
 /// together.
 /// </summary>
 internal static readonly IEqualityComparer<long> EntryComparer = new MatrixEntryComparer();
 private sealed class MatrixEntryComparer : IEqualityComparer<long> {
  public bool Equals(long a, long b) => a == b;
  public int GetHashCode(long key) => HashCode.Combine((int)(key >> 32), (int)key);
 }
 /// <summary>
 /// Compressed rows of the scaled matrix: start has n+1 offsets, column and value hold entries in
 /// ascending column order per row, and global maps a reduced row back to its full
 /// degree-of-freedom number.
 /// </summary>
 private readonly int[] start, column, global;
 /// <summary>
 /// scale[i] is 1/sqrt of the original diagonal, so the stored matrix has ones on its diagonal.
 /// </summary>
 private readonly double[] value, scale, diagonal;
 private readonly double[][] coordinates;
 private readonly int dof, n;
 private readonly bool reusable;
 /// <summary>
 /// Built on the first managed Solve and reused by later calls, since it depends only on the
 /// matrix.
 /// </summary>
 private Action<double[], double[]>? cachedPreconditioner;

 public AnalysisSparseSystem(int total, int[] rows, int[] cols, double[] values, Dictionary<int,double> prescribed, double[][] coordinates, int dof, CancellationToken token, bool reusable = false) {
  // Only the keys of prescribed are read; their rows and columns are left out, and global starts
  // in ascending order.
  this.coordinates = coordinates; this.dof = dof; this.reusable = reusable; global = Enumerable.Range(0,total).Where(i => !prescribed.ContainsKey(i)).ToArray(); n=global.Length;
  // index maps a full number to its reduced row, or -1 when prescribed, so entries touching a
  // prescribed degree of freedom are skipped below.
  var index = Enumerable.Repeat(-1, total).ToArray(); for(int i=0;i<n;i++) index[global[i]]=i;
  // Reordering is done only when the managed solver may run; the native path keeps ascending
  // order.
  if(reusable || !AnalysisNativeLinear.IsAvailable) {
  // Each off-diagonal triplet links both rows, so the graph is symmetric and the matrix is rebuilt
  // as full symmetric from one stored triangle.
  var adjacency=new List<int>[n]; for(int i=0;i<n;i++) adjacency[i]=new(); for(int index2=0;index2<values.Length;index2++){int a=index[rows[index2]],b=index[cols[index2]]; if(a>=0&&b>=0&&a!=b&&values[index2]!=0){adjacency[a].Add(b);adjacency[b].Add(a);} }
  var order=new List<int>(n); var visited=new bool[n]; var queue=new Queue<int>();
  // Reverse Cuthill-McKee ordering. It keeps the coupled 3D matrix in a
  // compact band, while ties are resolved by the original node number so the
  // result is reproducible.
  foreach(int first in Enumerable.Range(0,n).OrderBy(i=>adjacency[i].Count)){
   if(visited[first])continue;
   int componentStart=order.Count;queue.Enqueue(first);visited[first]=true;
   while(queue.Count>0){int item=queue.Dequeue();order.Add(item);foreach(int neighbour in adjacency[item].OrderBy(i=>adjacency[i].Count)) if(!visited[neighbour]){visited[neighbour]=true;queue.Enqueue(neighbour);} if((order.Count&4095)==0)token.ThrowIfCancellationRequested();}
   order.Reverse(componentStart,order.Count-componentStart);
  }
  // order[k] holds the old reduced row placed at position k; global and index are rebuilt so every
  // later step uses the new numbering.
  global=order.Select(i=>global[i]).ToArray(); for(int i=0;i<n;i++) index[global[i]]=i;
  }
  // Counts go into start[a+1] so that a running sum turns them into row offsets; an off-diagonal
  // entry is also counted for its mirror row.
  start=new int[n+1]; diagonal=new double[n]; for(int i=0;i<values.Length;i++){int a=index[rows[i]],b=index[cols[i]]; if(a>=0&&b>=0&&values[i]!=0){start[a+1]++; if(a!=b)start[b+1]++; else diagonal[a]=values[i];}}
  // Example: diagonal 4 gives scale 0.5. The running sum can share this loop because start[i] is
  // already final when start[i+1] is updated.
  scale=new double[n];for(int i=0;i<n;i++){if(!double.IsFinite(diagonal[i])||diagonal[i]<=0) throw new InvalidOperationException("計算行列が不正です。拘束条件とメッシュを確認してください。"); scale[i]=1/Math.Sqrt(diagonal[i]); start[i+1]+=start[i];}
  // next is a write cursor per row. Example: entry 2 with diagonals 4 and 1 is stored as 2*0.5*1 =
  // 1 in both rows.
  column=new int[start[n]];value=new double[start[n]];var next=(int[])start.Clone(); for(int i=0;i<values.Length;i++){int a=index[rows[i]],b=index[cols[i]]; if(a>=0&&b>=0&&values[i]!=0){double scaled=values[i]*scale[a]*scale[b];int p=next[a]++;column[p]=b;value[p]=scaled;if(a!=b){p=next[b]++;column[p]=a;value[p]=scaled;}}}
  // Sorted columns are needed: the lower triangle is then a prefix of each row, and the
  // factorization merges rows by column.
  for(int row=0;row<n;row++) Array.Sort(column,value,start[row],start[row+1]-start[row]);
 }

 /// <summary>
 /// Returns a full-length vector in unscaled units; positions of prescribed degrees of freedom stay
 /// 0.
 /// </summary>
 public double[] Solve(double[] fullRhs, CancellationToken token, Action<string>? progress, out int iterations, out double residual, double[]? initialGuess=null){
  var result=new double[fullRhs.Length];iterations=0;residual=0; if(n==0) return result;
  // b is the right side of the scaled system; originalNorm is the unscaled norm over free entries,
  // and a zero right side returns zeros without iterating.
  var b=new double[n]; for(int i=0;i<n;i++) b[i]=fullRhs[global[i]]*scale[i]; double originalNorm=0; foreach(int g in global) originalNorm+=fullRhs[g]*fullRhs[g]; originalNorm=Math.Sqrt(originalNorm); if(originalNorm==0) return result;
  // Near-null-space vectors in scaled variables, where a physical vector x maps to x/scale. For
  // dof 1 this is one constant vector. For dof 3 (x, y, z interleaved per node) it is three
  // translations and three rotations about the centre of the coordinate bounding box, with
  // positions divided by the largest box side; for instance an x-component gets z for the rotation
  // about y and -y for the rotation about z.
  if(!reusable&&AnalysisNativeLinear.IsAvailable){ int blockSize=dof==3?6:1;var nullspace=new double[n*blockSize];var rayleighScale=new double[n];var ray=new double[3];double span=0;for(int axis=0;axis<3;axis++){double low=coordinates.Min(p=>p[axis]),high=coordinates.Max(p=>p[axis]);ray[axis]=(low+high)/2;span=Math.Max(span,high-low);} if(span==0)span=1;for(int i=0;i<n;i++){rayleighScale[i]=1/scale[i];if(dof==1)nullspace[i]=rayleighScale[i];else{int a=global[i]%3,o=i*6;var point=coordinates[global[i]/3];double x=(point[0]-ray[0])/span,yy=(point[1]-ray[1])/span,zz=(point[2]-ray[2])/span;nullspace[o+a]=rayleighScale[i];if(a==0){nullspace[o+4]=zz*rayleighScale[i];nullspace[o+5]=-yy*rayleighScale[i];}if(a==1){nullspace[o+3]=-zz*rayleighScale[i];nullspace[o+5]=x*rayleighScale[i];}if(a==2){nullspace[o+3]=yy*rayleighScale[i];nullspace[o+4]=-x*rayleighScale[i];}}}
  var y=AnalysisNativeLinear.Run(start,column,value,b,dof,nullspace,rayleighScale,token,progress,out iterations,out residual);
  // Scaled variables are converted back by multiplying by scale.
  for(int i=0;i<n;i++)result[global[i]]=y[i]*scale[i];return result;
  }
  if(cachedPreconditioner==null){
   // Incomplete Cholesky preconditioner of the scaled matrix plus a diagonal
   // shift, retried with larger shifts if a pivot becomes non-positive.
   int[] lowerStart=new int[n+1]; for(int row=0;row<n;row++) for(int entry=start[row];entry<start[row+1]&&column[entry]<row;entry++) lowerStart[row+1]++; for(int row=0;row<n;row++) lowerStart[row+1]+=lowerStart[row];
   // Strictly lower entries are copied once so that each retry can restart from them.
   var lowerColumn=new int[lowerStart[n]];var lowerOriginal=new double[lowerStart[n]];
   for(int row=0;row<n;row++){int source=start[row],destination=lowerStart[row];while(source<start[row+1]&&column[source]<row){lowerColumn[destination]=column[source];lowerOriginal[destination]=value[source];source++;destination++;}}
   double[] lower=new double[lowerOriginal.Length],pivots=new double[n];bool factored=false;
   // Because the scaled diagonal is 1, a shift p makes each pivot start from 1+p. If every shift
   // fails, factored stays false and the identity is used, which on this scaled matrix amounts to
   // diagonal preconditioning.
   double usedPerturbation=0;foreach(double perturbation in new[]{0.0,0.001,0.01,0.1,1.0}){
    progress?.Invoke($"方程式の前処理を作成しています（係数 {perturbation:G3}）");
    Array.Copy(lowerOriginal,lower,lowerOriginal.Length);factored=true;
    // Row-wise zero-fill factorization: L[row,c] = (A[row,c] - sum of L[row,k]*L[c,k]) / pivot[c],
    // with k taken from columns both rows share, found by merging sorted lists. Pivots at or below
    // 1e-12 reject the shift.
    for(int row=0;row<n;row++){token.ThrowIfCancellationRequested();double diagonal=1+perturbation;for(int entry=lowerStart[row];entry<lowerStart[row+1];entry++){int c=lowerColumn[entry];double sum=lower[entry];int left=lowerStart[row],right=lowerStart[c];while(left<entry&&right<lowerStart[c+1]){int a=lowerColumn[left],other=lowerColumn[right];if(a==other)sum-=lower[left++]*lower[right++];else if(a<other)left++;else right++;}sum/=pivots[c];lower[entry]=sum;diagonal-=sum*sum;}if(!double.IsFinite(diagonal)||diagonal<=1e-12){factored=false;break;}pivots[row]=Math.Sqrt(diagonal);}
    if(factored){usedPerturbation=perturbation;break;}
   }
   progress?.Invoke(factored?$"方程式を計算しています（不完全コレスキー、係数 {usedPerturbation:G3}）":"方程式を計算しています（対角前処理）");
   // Applies (L*L^T)^-1: forward substitution row by row, then back substitution with L^T by
   // scattering each solved value down its column.
   cachedPreconditioner=(r,z)=>{Array.Copy(r,z,n);if(!factored) return;for(int row=0;row<n;row++){double sum=z[row];for(int entry=lowerStart[row];entry<lowerStart[row+1];entry++)sum-=lower[entry]*z[lowerColumn[entry]];z[row]=sum/pivots[row];}for(int row=n-1;row>=0;row--){double sum=z[row]/pivots[row];z[row]=sum;for(int entry=lowerStart[row];entry<lowerStart[row+1];entry++)z[lowerColumn[entry]]-=lower[entry]*sum;}};
  }
  void Multiply(double[] x,double[] y) {for(int row=0;row<n;row++) {double sum=0;for(int entry=start[row];entry<start[row+1];entry++)sum+=value[entry]*x[column[entry]];y[row]=sum;}}
  double Dot(double[] a,double[] c) {double sum=0;for(int i=0;i<n;i++)sum+=a[i]*c[i];return sum;}
  // Dividing by scale turns the scaled residual back into b - A*x, measured relative to the right
  // side's norm.
  double ScaledResidual(double[] r) {double sum=0;for(int i=0;i<n;i++) {double unscaled=r[i]/scale[i];sum+=unscaled*unscaled;}return Math.Sqrt(sum)/originalNorm;}
  var d=new double[n];var r=(double[])b.Clone();var p=new double[n];var q=new double[n];var z=new double[n];
  // A guess is turned into scaled variables as x/scale, and entries for prescribed positions are
  // ignored.
  if(initialGuess!=null){for(int i=0;i<n;i++)d[i]=initialGuess[global[i]]/scale[i];var guessMultiply=new double[n];Multiply(d,guessMultiply);for(int i=0;i<n;i++)r[i]=b[i]-guessMultiply[i];}
  cachedPreconditioner(r,z);Array.Copy(z,p,n);double rz=Dot(r,z);residual=ScaledResidual(r);
  var stopwatch=Stopwatch.StartNew();double lastReport=0;
  const int maxIterations=20000;
  // The recurrence target is tighter than the 1e-8 that the true residual must meet.
  double target=reusable?1e-10:1e-9;iterations=0;
  // A non-positive p·Ap or r·z means the matrix is not positive definite along that direction.
  // When the updated residual reaches target, the true residual is recomputed; if it is still
  // above 1e-8, the method restarts from it with a fresh search direction. Progress is reported at
  // most about once per second.
  while(iterations<maxIterations&&residual>target){token.ThrowIfCancellationRequested();Multiply(p,q);double denominator=Dot(p,q);if(!double.IsFinite(denominator)||denominator<=0||!double.IsFinite(rz)||rz<=0) throw new InvalidOperationException("拘束不足、または計算行列が不安定です。");double alpha=rz/denominator;for(int i=0;i<n;i++){d[i]+=alpha*p[i];r[i]-=alpha*q[i];}iterations++;residual=ScaledResidual(r);if(!double.IsFinite(residual)) throw new InvalidOperationException("計算が収束しませんでした。");if(residual<=target){Multiply(d,z);for(int i=0;i<n;i++)r[i]=b[i]-z[i];residual=ScaledResidual(r);if(residual<=1e-8)break;cachedPreconditioner(r,z);Array.Copy(z,p,n);rz=Dot(r,z);}else{cachedPreconditioner(r,z);double nextRz=Dot(r,z);double beta=nextRz/rz;for(int i=0;i<n;i++)p[i]=z[i]+beta*p[i];rz=nextRz;if(stopwatch.Elapsed.TotalSeconds-lastReport>=1){progress?.Invoke($"3D方程式 {iterations}回　残差 {residual:G3}　{stopwatch.Elapsed.TotalSeconds:F1}秒");lastReport=stopwatch.Elapsed.TotalSeconds;}}}
  // The final check uses the true residual whatever ended the loop, so reaching maxIterations also
  // throws.
  Multiply(d,z);for(int i=0;i<n;i++)r[i]=b[i]-z[i];residual=ScaledResidual(r);
  if(!double.IsFinite(residual) || residual>1e-8) throw new InvalidOperationException("計算が精度条件に達しませんでした。拘束条件やメッシュ寸法を確認してください。");
  for(int i=0;i<n;i++)result[global[i]]=d[i]*scale[i];return result;
 }
}

/// <summary>
/// Geometry of 10-node tetrahedra: corner nodes 0-3, then the midside node of Edges[i] at index
/// 4+i.
/// </summary>
public static class AnalysisTetrahedron {
 public static readonly int[][] Edges = {new[]{0,1},new[]{1,2},new[]{2,0},new[]{0,3},new[]{1,3},new[]{2,3}};
 /// <summary>
 /// For positive Det the right-hand normal of each face points away from the opposite corner; for
 /// the unit tetrahedron, face {1,2,3} gives (1,1,1).
 /// </summary>
 public static readonly int[][] Faces = {new[]{0,2,1},new[]{0,1,3},new[]{1,2,3},new[]{2,0,3}};
 /// <summary>
 /// DL[a,i] is the derivative of barycentric coordinate L_i with respect to q_a, where L0 =
 /// 1-q0-q1-q2 and L_i = q_{i-1}.
 /// </summary>
 private static readonly double[,] DL = {{-1,1,0,0},{-1,0,1,0},{-1,0,0,1}};
 /// <summary>
 /// With L0 included, every point's barycentric coordinates are a permutation of (A,B,B,B); for
 /// (B,B,B), L0 = 1-3B = A.
 /// </summary>
 private const double A=0.5854101966249685, B=0.1381966011250105;
 public static readonly double[][] IntegrationPoints = {new[]{B,B,B},new[]{A,B,B},new[]{B,A,B},new[]{B,B,A}};

 /// <summary>
 /// Original vertices keep their numbers and new midside nodes are appended after them; boundary
 /// triangles become 6-node faces.
 /// </summary>
 public static AnalysisMesh Convert(double[][] vertices, int[][] tetrahedra, AnalysisBoundary[] boundary) {
  var points=vertices.Select(p=>(double[])p.Clone()).ToList();var mids=new Dictionary<(int,int),int>();
  // The sorted edge key makes neighbouring elements share one midside node.
  int Midpoint(int a,int b){var k=(Math.Min(a,b),Math.Max(a,b));if(mids.TryGetValue(k,out int found))return found;found=points.Count;mids.Add(k,found);points.Add(new[]{(points[a][0]+points[b][0])/2,(points[a][1]+points[b][1])/2,(points[a][2]+points[b][2])/2});return found;}
  var elements=new int[tetrahedra.Length][];
  for(int index=0;index<elements.Length;index++){var t=(int[])tetrahedra[index].Clone();if(t.Length!=4||t.Distinct().Count()!=4||t.Any(k=>k<0||k>=vertices.Length))throw new ArgumentException("四面体の節点が不正です。");
   // Swapping nodes 1 and 2 flips the sign of Det, so every element has positive orientation;
   // midside nodes are added after the swap and follow the corrected order.
   double d=Det(vertices[t[0]],vertices[t[1]],vertices[t[2]],vertices[t[3]]);if(!double.IsFinite(d)||d==0)throw new ArgumentException("体積0の四面体が含まれています。");if(d<0)(t[1],t[2])=(t[2],t[1]);elements[index]=t.Concat(Edges.Select(e=>Midpoint(t[e[0]],t[e[1]]))).ToArray();}
  // Face midside nodes go on edges (0,1), (1,2), (2,0); an edge that no tetrahedron contains
  // cannot be found and throws.
  var converted=new AnalysisBoundary[boundary.Length];for(int index=0;index<converted.Length;index++){var b=boundary[index];var s=b.Nodes;if(s.Length!=3||s.Distinct().Count()!=3||s.Any(k=>k<0||k>=vertices.Length))throw new ArgumentException("四面体の境界が不正です。");var nodes=new int[6];Array.Copy(s,nodes,3);for(int index2=0;index2<3;index2++){int a=s[index2],c=s[(index2+1)%3];if(!mids.TryGetValue((Math.Min(a,c),Math.Max(a,c)),out nodes[index2+3]))throw new ArgumentException("境界と内部メッシュが接続していません。");}converted[index]=new AnalysisBoundary{Group=b.Group,Nodes=nodes};}
  var result=new AnalysisMesh{Dimension=3,Points=points.ToArray(),Elements=elements,Boundaries=converted};result.Validate();return result;
 }
 /// <summary>
 /// Triple product (a-o)·((b-o)×(c-o)), six times the signed volume; the unit corner tetrahedron
 /// gives 1.
 /// </summary>
 public static double Det(double[] o,double[] a,double[] b,double[] c){double x1=a[0]-o[0],x2=a[1]-o[1],x3=a[2]-o[2],y1=b[0]-o[0],y2=b[1]-o[1],y3=b[2]-o[2],z1=c[0]-o[0],z2=c[1]-o[1],z3=c[2]-o[2];return x1*(y2*z3-y3*z2)-x2*(y1*z3-y3*z1)+x3*(y1*z2-y2*z1);}
 /// <summary>
 /// Corners use L(2L-1) and edges 4*La*Lb, with derivatives from DL. At q=(0,0,0), n[0]=1 and all
 /// others are 0.
 /// </summary>
 public static void Shape(double[] q,out double[] n,out double[,] dn){var l=new double[]{1-q[0]-q[1]-q[2],q[0],q[1],q[2]};n=new double[10];dn=new double[3,10];for(int i=0;i<4;i++){n[i]=l[i]*(2*l[i]-1);for(int a=0;a<3;a++)dn[a,i]=(4*l[i]-1)*DL[a,i];}for(int i=0;i<6;i++){int a=Edges[i][0],b=Edges[i][1];n[4+i]=4*l[a]*l[b];for(int k=0;k<3;k++)dn[k,4+i]=4*(DL[k,a]*l[b]+l[a]*DL[k,b]);}}
 /// <summary>
 /// The cross product has length twice the area, so the value is area/3, given only to midside
 /// nodes. Legs of 1 give 1/6 each, summing to the area 0.5.
 /// </summary>
 public static double[] BoundaryWeights(double[][] points,int[] ids){var p0=points[ids[0]];var p1=points[ids[1]];var p2=points[ids[2]];double e1=p1[0]-p0[0],e2=p1[1]-p0[1],e3=p1[2]-p0[2],f1=p2[0]-p0[0],f2=p2[1]-p0[1],f3=p2[2]-p0[2];double n1=e2*f3-e3*f2,n2=e3*f1-e1*f3,n3=e1*f2-e2*f1;double area=Math.Sqrt(n1*n1+n2*n2+n3*n3)/6;if(!double.IsFinite(area)||area<=0)throw new ArgumentException("境界の面積が不正です。");return new[]{0.0,0,0,area,area,area};}
 public static void ValidateStraightEdges(AnalysisMesh mesh) {
  foreach(var tetra in mesh.Elements) for(int edge=0;edge<6;edge++) {
   var a=mesh.Points[tetra[Edges[edge][0]]];var b=mesh.Points[tetra[Edges[edge][1]]];var mid=mesh.Points[tetra[4+edge]];
   double chord=0,offset=0;
   for(int axis=0;axis<3;axis++) {
    chord+=(a[axis]-b[axis])*(a[axis]-b[axis]);
    double error=mid[axis]-(a[axis]+b[axis])/2;
    offset+=error*error;
   }
   // The squared offset may be at most 1e-20 times the squared chord, but at least 1e-20. For a
   // chord of 10 this allows a midside node about 1e-9 off the midpoint.
   if(offset>1e-20*Math.Max(chord,1.0)) throw new ArgumentException("曲線辺を持つ四面体は未対応です。メッシュを作成し直してください。");
  }
 }
}

/// <summary>
/// Wraps a stored transient heat result so single frames can be shown with a fixed colour range.
/// </summary>
public sealed class AnalysisThermalHistory {
 private readonly AnalysisMesh mesh;
 private readonly AnalysisMaterial material;
 private readonly AnalysisMaterial[] bodyMaterials;
 private readonly AnalysisResult history;
 public AnalysisThermalHistory(AnalysisMesh mesh,AnalysisMaterial material,AnalysisResult history):this(new AnalysisProblem{Mesh=mesh,Material=material},history){}
 private readonly Dictionary<int,AnalysisResult> cache=new();
 /// <summary>
 /// Materials are copied, and every frame must have one temperature per mesh point. low and high
 /// span all frames so each displayed frame shares one scale.
 /// </summary>
 public AnalysisThermalHistory(AnalysisProblem problem,AnalysisResult history){mesh=problem.Mesh;material=problem.Material.Copy();bodyMaterials=problem.BodyMaterials.Select(m=>m.Copy()).ToArray();this.history=history;low=double.PositiveInfinity;high=double.NegativeInfinity;foreach(var f in history.ThermalFrames){if(f.Temperatures.Length!=mesh.Points.Length)throw new ArgumentException("時刻別の温度とメッシュが一致しません。");foreach(double t in f.Temperatures){low=Math.Min(low,t);high=Math.Max(high,t);}}}
 /// <summary>
 /// Needs at least one frame, since Math.Clamp throws when its minimum exceeds its maximum.
 /// </summary>
 public AnalysisResult Display(int index,bool includeFlux)
{index=Math.Clamp(index,0,history.ThermalFrames.Length-1);var frame=history.ThermalFrames[index];
 if(!cache.TryGetValue(index,out AnalysisResult? result)){
  // At most three frames stay cached; one existing key is removed before adding another.
  if(cache.Count>=3)cache.Remove(cache.Keys.First());
  result=new AnalysisResult{Kind="heat",Values=frame.Temperatures.Select(t=>new[]{t}).ToArray(),ThermalTime=frame.Time,ThermalScaleMinimum=low,ThermalScaleMaximum=high,ThermalBoundarySummary=history.ThermalBoundarySummary,Reaction=new[]{frame.PrescribedPower},Summary=$"非定常熱解析　時刻 {frame.Time:G6} 秒"};
  cache[index]=result;
 }
 // Flux is written into the cached result, so each cached frame computes it once.
 if(includeFlux&&result.ElementValues.Length==0){
  int dimension=mesh.Dimension;
  if(gradients==null){
  gradients=new double[mesh.Elements.Length][];
  // Gradients are taken at one point per element: the reference centroid for tetrahedra and the
  // reference origin otherwise.
  double[] xi=mesh.UsesTetrahedra?new[]{.25,.25,.25}:new double[dimension];
  for(int element=0;element<gradients.Length;element++){
   var connectivity=mesh.Elements[element];AnalysisSolver.Gradient(dimension,mesh.Points,connectivity,xi,out var derivatives);
   var values=new double[connectivity.Length*dimension];var localMaterial=bodyMaterials.Length==0?material:bodyMaterials[mesh.ElementBodies[element]-1];
   // Stores -k·dN/dx per node and axis; body numbers are 1-based into bodyMaterials, and with no
   // body materials the problem material is used.
   for(int node=0;node<connectivity.Length;node++)for(int axis=0;axis<dimension;axis++)values[node*dimension+axis]=-localMaterial.ConductivityPerMillimeter*derivatives[axis,node];
   gradients[element]=values;
  }
  }
  result.ElementValues=new double[mesh.Elements.Length][];
  for(int element=0;element<mesh.Elements.Length;element++){
   var connectivity=mesh.Elements[element];var values=new double[dimension];var gradient=gradients[element];
   // Flux per axis is the sum over nodes of that operator times the node temperature.
   for(int node=0;node<connectivity.Length;node++)for(int axis=0;axis<dimension;axis++)values[axis]+=gradient[node*dimension+axis]*frame.Temperatures[connectivity[node]];
   result.ElementValues[element]=values;
  }
 }
 return result;}
 /// <summary>
 /// Frame-independent flux operators, built on the first flux request and reused for every frame.
 /// </summary>
 private double[][]? gradients;
 /// <summary>
 /// Temperature range over all frames, set once in the constructor.
 /// </summary>
 private readonly double low,high;
 /// <summary>
 /// One row per frame and node, with 1-based node numbers and round-trip G17 values in invariant
 /// culture.
 /// </summary>
 public static void WriteCsv(System.IO.TextWriter writer,AnalysisResult history){writer.WriteLine("Time_s,Node,Temperature_C");foreach(var frame in history.ThermalFrames)for(int i=0;i<frame.Temperatures.Length;i++)writer.WriteLine(frame.Time.ToString("G17",System.Globalization.CultureInfo.InvariantCulture)+","+(i+1)+","+frame.Temperatures[i].ToString("G17",System.Globalization.CultureInfo.InvariantCulture));}
}
