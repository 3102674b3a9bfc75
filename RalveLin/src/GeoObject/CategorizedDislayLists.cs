/*
 * Collects geometry objects by layer into face, transparent, curve, annotation and unscaled
 * buckets through the ICategorizedDislayLists Add methods, then Finish paints each bucket into
 * per-layer display lists that the Paint methods replay, filtered by a layer-visibility predicate.
 * Curves, texts and dimensions owned by displayOrderOwner go instead into a display-order list and
 * are painted in order-index chunks, so that overlapping lines keep their order across layers.
 * After Finish, the TryAddVisibleObjects, TryMarkObjectDirty and TryRemoveObject methods update
 * those chunks and a copy of the annotation lists in place. RebuildDirtyDisplayLists then repaints
 * only the chunks and annotation layers marked dirty. Clear empties everything and disposes the
 * display-order lists.
 */
#nullable enable
using RalveLin.Attribute;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace RalveLin.GeoObject
{
	/// <summary>
	/// PaintToDisplayList 処理で使用するリスト群
	/// </summary>
	internal class CategorizedDislayLists : ICategorizedDislayLists
	{
		/// <summary>
		/// Number of consecutive order indices grouped into one chunk, so that a change repaints at
		/// most this many indices' worth of curves. For example, index 1030 falls in chunk 2, since
		/// 1030 / 512 = 2.
		/// </summary>
		private const int CurveDisplayOrderChunkSize = 512;

		/// <summary>
		/// Per-layer display lists produced by Finish, or by SetDrawingSilhouettes for the
		/// silhouette lists, and replayed by the matching Paint methods.
		/// </summary>
		internal LayerToDisplayListDictionary layerFaceDisplayList;
		internal LayerToDisplayListDictionary layerCurveDisplayList;
		internal LayerToDisplayListDictionary layerTransparentDisplayList;
		internal LayerToDisplayListDictionary layerAnnotationDisplayList;
		internal LayerToDisplayListDictionary layerDraftingCurveDisplayList;
		internal LayerToDisplayListDictionary layerDrawingSilhouetteDisplayList;

		/// <summary>
		/// Per-layer object buckets filled by Add and AddAnnotation; Finish empties the face,
		/// curve, transparent and annotation buckets after painting them, while unscaled objects
		/// stay and are painted directly each frame.
		/// </summary>
		internal Dictionary<Layer, GeoObjectList> layerUnscaledObjects;
		internal Dictionary<Layer, List<IGeoObject>> layerFaceObjects;
		internal Dictionary<Layer, List<IGeoObject>> layerCurveObjects;
		internal Dictionary<Layer, List<IGeoObject>> layerTransparentObjects;
		internal Dictionary<Layer, List<IGeoObject>> layerAnnotationObjects;
		/// <summary>
		/// Objects whose Owner is this reference take the display-order path; when it is null, Add
		/// sends no object there.
		/// </summary>
		private readonly IGeoObjectOwner? displayOrderOwner;
		/// <summary>
		/// When true, Finish also builds the drafting-curve lists, and every incremental Try method
		/// returns false.
		/// </summary>
		private readonly bool buildDraftingCurveDisplayLists;
		/// <summary>
		/// Display-order objects in the order Add received them; Finish splits them into draft and
		/// normal curves.
		/// </summary>
		private readonly List<IGeoObject> curveDisplayOrderObjects = new();
		private readonly List<CurveDisplayOrderChunk> curveDisplayOrderChunks = new();
		/// <summary>
		/// Looks up a chunk by a key that combines the draft flag in the high 32 bits with the
		/// chunk index in the low bits.
		/// </summary>
		private readonly Dictionary<long, CurveDisplayOrderChunk> curveDisplayOrderChunkByKey = new();
		/// <summary>
		/// Reference-keyed, so objects that override Equals are still told apart; it lets a later
		/// change find the chunk that holds an object.
		/// </summary>
		private readonly Dictionary<IGeoObject, CurveDisplayOrderChunk> curveDisplayOrderChunkByObject = new(ReferenceEqualityComparer.Instance);
		/// <summary>
		/// Order index of each display-order curve or owned annotation; later inserts use it to
		/// place objects and sort annotation caches.
		/// </summary>
		private readonly Dictionary<IGeoObject, int> displayOrderIndexByObject = new(ReferenceEqualityComparer.Instance);
		/// <summary>
		/// Negative means no index has been set, and Add then numbers objects by the current count
		/// of indexed objects.
		/// </summary>
		private int currentDisplayOrderIndex = -1;
		/// <summary>
		/// Copy of the annotation lists, kept after Finish empties layerAnnotationObjects; it is
		/// null until the first Finish and lets a single annotation layer be repainted.
		/// </summary>
		private Dictionary<Layer, List<IGeoObject>>? annotationDisplayObjectsByLayer;
		/// <summary>
		/// Maps owned Text objects to the layer list that holds them; only objects listed here can
		/// be marked dirty or removed on the annotation path.
		/// </summary>
		private Dictionary<IGeoObject, Layer>? annotationDisplayLayerByObject;
		/// <summary>
		/// Annotation layers whose display list RebuildDirtyDisplayLists must repaint.
		/// </summary>
		private HashSet<Layer>? dirtyAnnotationDisplayLayers;

		/// <summary>
		/// Layer key used when an object or silhouette has no layer; the visibility checks always
		/// treat it as visible.
		/// </summary>
		public Layer NullLayer;

		/// <summary>
		/// One display list with the layer its curves were painted on, so PaintCurvesInDisplayOrder
		/// can apply the layer filter per list.
		/// </summary>
		private class CurveDisplayOrderListItem
		{
			public Layer? Layer;
			public IPaintTo3DList? DisplayList;
		}

		/// <summary>
		/// A block of at most 512 consecutive order indices, kept separately for draft and normal
		/// curves. Objects that share an order index are kept in the order they were added.
		/// Dirty marks the chunk for rebuilding.
		/// </summary>
		private class CurveDisplayOrderChunk
		{
			/// <summary>
			/// Draft chunks are sorted ahead of normal chunks with the same index.
			/// </summary>
			public bool Draft;
			public int Index;
			public bool Dirty;
			/// <summary>
			/// Sorted by order index, so walking Values yields the curves in display order.
			/// </summary>
			public readonly SortedDictionary<int, List<IGeoObject>> Objects = new();
			public readonly List<CurveDisplayOrderListItem> DisplayLists = new();

			/// <summary>Adds the object at its order index; an object added again at its own index is kept once.</summary>
			public void Add( int orderIndex, IGeoObject go )
			{
				// Creates the bucket for a new order index on first use.
				if( !Objects.TryGetValue( orderIndex, out List<IGeoObject>? sameIndex ) ) {
					sameIndex = new List<IGeoObject>();
					Objects[orderIndex] = sameIndex;
				}
				// Contains uses the objects' equality, unlike the reference-keyed maps of the
				// outer class.
				if( !sameIndex.Contains( go ) ) {
					sameIndex.Add( go );
				}
			}
		}

		/// <summary>
		/// The owner selects the objects that take the display-order path; passing true for the
		/// drafting flag turns off the incremental updates.
		/// </summary>
		public CategorizedDislayLists( IGeoObjectOwner? displayOrderOwner = null, bool buildDraftingCurveDisplayLists = false )
		{
			this.displayOrderOwner = displayOrderOwner;
			this.buildDraftingCurveDisplayLists = buildDraftingCurveDisplayLists;
			layerFaceDisplayList = new LayerToDisplayListDictionary();
			layerCurveDisplayList = new LayerToDisplayListDictionary();
			layerTransparentDisplayList = new LayerToDisplayListDictionary();
			layerAnnotationDisplayList = new LayerToDisplayListDictionary();
			layerDraftingCurveDisplayList = new LayerToDisplayListDictionary();
			layerDrawingSilhouetteDisplayList = new LayerToDisplayListDictionary();
			layerUnscaledObjects = new Dictionary<Layer, GeoObjectList>();
			layerFaceObjects = new Dictionary<Layer, List<IGeoObject>>();
			layerCurveObjects = new Dictionary<Layer, List<IGeoObject>>();
			layerTransparentObjects = new Dictionary<Layer, List<IGeoObject>>();
			layerAnnotationObjects = new Dictionary<Layer, List<IGeoObject>>();
			NullLayer = new Layer( "NullLayer" );
		}

		/// <summary>
		/// Sets the order index that the next Add and AddAnnotation calls record, until it is set
		/// again.
		/// </summary>
		internal void SetCurrentDisplayOrderIndex( int index )
		{
			currentDisplayOrderIndex = index;
		}

		/// <summary>
		/// Disposeして解放するメモリ領域を持っているのだから、GarbageCollectorに頼るのではなく Clear()のタイミングで全部Disposeしよう！の方が滅茶安全よ
		/// </summary>
		private void ClearCurveDisplayOrderLists()
		{
			// Disposes each chunk's display lists before the chunk lists and lookups are dropped,
			// so no list is left to the garbage collector.
			foreach( CurveDisplayOrderChunk chunk in curveDisplayOrderChunks ) {
				if( chunk != null ) {
					foreach( CurveDisplayOrderListItem item in chunk.DisplayLists ) {
						if( item != null ) {
							item.DisplayList?.Dispose();
						}
					}
					chunk.DisplayLists.Clear();
					chunk.Objects.Clear();
				}
			}
			curveDisplayOrderChunks.Clear();
			curveDisplayOrderChunkByKey.Clear();
			curveDisplayOrderChunkByObject.Clear();
		}

		/// <summary>
		/// Unlike Finish, this also forgets the display-order objects, their order indices and the
		/// annotation repair cache, so a new collection pass starts empty.
		/// </summary>
		internal void Clear()
		{
			layerFaceDisplayList.Clear();
			layerCurveDisplayList.Clear();
			layerTransparentDisplayList.Clear();
			layerAnnotationDisplayList.Clear();
			layerDraftingCurveDisplayList.Clear();
			layerDrawingSilhouetteDisplayList.Clear();
			ClearCurveDisplayOrderLists();
			layerUnscaledObjects.Clear();
			layerFaceObjects.Clear();
			layerCurveObjects.Clear();
			layerTransparentObjects.Clear();
			layerAnnotationObjects.Clear();
			curveDisplayOrderObjects.Clear();
			displayOrderIndexByObject.Clear();
			annotationDisplayObjectsByLayer?.Clear();
			annotationDisplayLayerByObject?.Clear();
			dirtyAnnotationDisplayLayers?.Clear();
		}

		/// <summary>
		/// A draft curve is a Line whose layer name ordinally equals the fixed draft-layer name;
		/// other curve types on that layer count as normal.
		/// </summary>
		private static bool IsDraftCurve( IGeoObject go )
		{
			return go is Line && go.Layer != null && string.Equals( go.Layer.Name, "下書き線", StringComparison.Ordinal );
		}

		/// <summary>
		/// Returns the single chunk for this draft flag and index block, creating it already marked
		/// dirty.
		/// </summary>
		private CurveDisplayOrderChunk GetOrCreateCurveChunk( bool draft, int orderIndex )
		{
			// Negative order indices all fall into chunk 0.
			int chunkIndex = orderIndex >= 0 ? orderIndex / CurveDisplayOrderChunkSize : 0;
			// Casting the index through uint keeps its sign bits out of the draft bit.
			long key = ((long)(draft ? 1 : 0) << 32) | (uint)chunkIndex;
			if( curveDisplayOrderChunkByKey.TryGetValue( key, out CurveDisplayOrderChunk? existing ) ) {
				return existing;
			}
			CurveDisplayOrderChunk chunk = new CurveDisplayOrderChunk { Draft = draft, Index = chunkIndex, Dirty = true };
			curveDisplayOrderChunkByKey[key] = chunk;
			curveDisplayOrderChunks.Add( chunk );
			// Re-sorts on each new chunk so draft chunks come first, then ascending index;
			// PaintCurvesInDisplayOrder relies on this list order. Since true.CompareTo(false) is
			// 1, negating it puts the draft chunks ahead.
			curveDisplayOrderChunks.Sort( ( left, right ) => {
				int draftOrder = left.Draft.CompareTo( right.Draft );
				if( draftOrder != 0 ) {
					return -draftOrder;
				}
				return left.Index.CompareTo( right.Index );
			} );
			return chunk;
		}

		/// <summary>
		/// 可視の curve をレイヤー連結ごとに描画順序リストへ出力する
		/// </summary>
		private void BuildCurveChunk( IPaintTo3D paintTo3D, CurveDisplayOrderChunk chunk )
		{
			// Drops the chunk's old lists first; the rebuild replaces them all.
			foreach( CurveDisplayOrderListItem item in chunk.DisplayLists ) {
				if( item != null ) {
					item.DisplayList?.Dispose();
				}
			}
			chunk.DisplayLists.Clear();

			// Runs of consecutive visible objects on the same layer share one display list. For
			// example, the order A and B on layer 1, then C on layer 2, then D on layer 1 gives
			// three lists, [A, B], [C] and [D], which keeps the order while still allowing a
			// per-layer filter.
			Layer? currentLayer = null;
			bool listOpen = false;
			List<IGeoObject>? currentObjects = null;

			// Paints the collected run and stores the closed list with its layer; it does nothing
			// when no list is open.
			void CloseCurrentList()
			{
				if( !listOpen ) {
					return;
				}
				Model.PaintCurveObjectsWithLineBatches( paintTo3D, currentObjects, null );
				chunk.DisplayLists.Add( new CurveDisplayOrderListItem { Layer = currentLayer, DisplayList = paintTo3D.CloseList() } );
				listOpen = false;
				currentObjects = null;
			}

			// Objects come out by ascending order index, and objects that share an index come out
			// in the order they were added.
			foreach( IGeoObject go in chunk.Objects.Values.SelectMany( sameIndex => sameIndex ) ) {
				if( go == null || !go.IsVisible ) {
					continue;
				}

				Layer layer = go.Layer ?? NullLayer;
				// A layer change, compared by reference, ends the current run and opens a new
				// list.
				if( !listOpen || !ReferenceEquals( layer, currentLayer ) ) {
					CloseCurrentList();
					currentLayer = layer;
					paintTo3D.OpenList( "layout-curves-display-order" );
					currentObjects = new List<IGeoObject>();
					listOpen = true;
				}

				currentObjects.Add( go );
			}
			// Closes the last run; a chunk with no visible objects ends with no lists.
			CloseCurrentList();
			chunk.Dirty = false;
		}

		/// <summary>
		/// Finish 中に、描画順序付きの linear geometry display list を追加する
		/// </summary>
		private void AppendCurveDisplayOrderLists( IPaintTo3D paintTo3D, IEnumerable<IGeoObject> objects )
		{
			// With a frame-cache painter, objects go into index-keyed chunks that can later be
			// rebuilt one at a time; only objects that have an order index are placed.
			if( paintTo3D is ITransientFrameCache ) {
				HashSet<CurveDisplayOrderChunk> dirtyChunks = new HashSet<CurveDisplayOrderChunk>();
				foreach( IGeoObject go in objects ) {
					if( go != null && displayOrderIndexByObject.TryGetValue( go, out int orderIndex ) ) {
						CurveDisplayOrderChunk chunk = GetOrCreateCurveChunk( IsDraftCurve( go ), orderIndex );
						chunk.Add( orderIndex, go );
						curveDisplayOrderChunkByObject[go] = chunk;
						chunk.Dirty = true;
						dirtyChunks.Add( chunk );
					}
				}
				// Only chunks touched by these objects are rebuilt: draft chunks first, then
				// normal ones, in ascending index.
				foreach( CurveDisplayOrderChunk chunk in dirtyChunks.OrderBy( item => item.Draft ? 0 : 1 ).ThenBy( item => item.Index ) ) {
					BuildCurveChunk( paintTo3D, chunk );
				}
				return;
			}

			// Otherwise a single chunk holds the objects numbered 0, 1, 2 and so on in enumeration
			// order. It is registered in neither lookup, so TryMarkObjectDirty and TryRemoveObject
			// do not find these objects.
			int index = 0;
			// The chunk counts as draft if any of the objects is a draft curve, and its Index is
			// its position in the chunk list.
			CurveDisplayOrderChunk currentChunk = new CurveDisplayOrderChunk { Draft = objects.Any( IsDraftCurve ), Index = curveDisplayOrderChunks.Count, Dirty = true };
			foreach( IGeoObject go in objects ) {
				if( go != null ) {
					currentChunk.Objects[index++] = new List<IGeoObject> { go };
				}
			}
			if( currentChunk.Objects.Count > 0 ) {
				curveDisplayOrderChunks.Add( currentChunk );
				BuildCurveChunk( paintTo3D, currentChunk );
			}
		}

		/// <summary>
		/// Must run while layerAnnotationObjects still holds its lists, since Finish empties them
		/// right after. The copied lists let a single annotation layer be repainted later.
		/// </summary>
		private void BuildAnnotationDisplayRepairCache()
		{
			annotationDisplayObjectsByLayer = new Dictionary<Layer, List<IGeoObject>>();
			annotationDisplayLayerByObject = new Dictionary<IGeoObject, Layer>( ReferenceEqualityComparer.Instance );
			dirtyAnnotationDisplayLayers = new HashSet<Layer>();
			foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerAnnotationObjects ) {
				List<IGeoObject> cachedObjects = new List<IGeoObject>( pair.Value );
				annotationDisplayObjectsByLayer[pair.Key] = cachedObjects;
				foreach( IGeoObject go in cachedObjects ) {
					// Only Text objects owned by displayOrderOwner become addressable; other
					// annotations stay in the copy and are repainted with their layer.
					if( go is Text && ReferenceEquals( go.Owner, displayOrderOwner ) ) {
						annotationDisplayLayerByObject[go] = pair.Key;
					}
				}
			}
		}

		/// <summary>
		/// Returns true only after marking the chunk or annotation layer that holds the object.
		/// </summary>
		internal bool TryMarkObjectDirty( IGeoObject go )
		{
			if( go == null || buildDraftingCurveDisplayLists ) {
				return false;
			}
			if( curveDisplayOrderChunkByObject.TryGetValue( go, out CurveDisplayOrderChunk? curveChunk ) && curveChunk != null ) {
				// If the owner or the draft status changed since the object was placed, the chunk
				// no longer matches and the method returns false without marking it.
				if( !ReferenceEquals( go.Owner, displayOrderOwner ) || IsDraftCurve( go ) != curveChunk.Draft ) {
					return false;
				}
				curveChunk.Dirty = true;
				return true;
			}
			if( annotationDisplayLayerByObject != null && dirtyAnnotationDisplayLayers != null && annotationDisplayLayerByObject.TryGetValue( go, out Layer? annotationLayer ) ) {
				// On the annotation path, the method also returns false if the object moved to
				// another layer, compared with NullLayer in place of a null layer.
				if( !ReferenceEquals( go.Owner, displayOrderOwner ) || !ReferenceEquals( go.Layer ?? NullLayer, annotationLayer ) ) {
					return false;
				}
				dirtyAnnotationDisplayLayers.Add( annotationLayer );
				return true;
			}
			return false;
		}

		/// <summary>
		/// Inserts objects with their order indices into the display-order chunks or annotation
		/// caches without repainting, and marks what must be rebuilt. The two lists pair up by
		/// position.
		/// </summary>
		internal bool TryAddVisibleObjects( IPaintTo3D paintTo3D, IList<IGeoObject> objects, IList<int> orderIndices )
		{
			if( paintTo3D == null || objects == null || orderIndices == null ||
				objects.Count != orderIndices.Count || buildDraftingCurveDisplayLists ) {
				return false;
			}
			// Checks every object before anything changes, so a false result leaves all state as
			// it was: each object must be owned by displayOrderOwner, and must be a curve or a
			// Text but not a Hatch or a Dimension.
			for( int i = 0; i < objects.Count; i++ ) {
				IGeoObject go = objects[i];
				if( go == null || !ReferenceEquals( go.Owner, displayOrderOwner ) ) {
					return false;
				}
				if( go is not ICurve && go is not Text ) {
					return false;
				}
				if( go is Hatch || go is Dimension ) {
					return false;
				}
			}
			// The annotation cache only exists after Finish, so inserting before the first Finish
			// fails.
			if( annotationDisplayObjectsByLayer == null || annotationDisplayLayerByObject == null ||
				dirtyAnnotationDisplayLayers == null ) {
				return false;
			}

			for( int i = 0; i < objects.Count; i++ ) {
				IGeoObject go = objects[i];
				int orderIndex = orderIndices[i];
				displayOrderIndexByObject[go] = orderIndex;
				// Text goes to the annotation cache only when the painter triangulates text;
				// otherwise it is placed in a curve chunk like the other curves.
				if( go is Text && paintTo3D.TriangulateText ) {
					Layer layer = go.Layer ?? NullLayer;
					if( !annotationDisplayObjectsByLayer.TryGetValue( layer, out List<IGeoObject>? cachedObjects ) ) {
						cachedObjects = new List<IGeoObject>();
						annotationDisplayObjectsByLayer[layer] = cachedObjects;
					}
					// A Text already cached is skipped, so adding it twice does not duplicate it.
					if( !annotationDisplayLayerByObject.ContainsKey( go ) ) {
						cachedObjects.Add( go );
						// Keeps the layer list in order-index order. An object without a recorded
						// index sorts as 0.
						cachedObjects.Sort( ( left, right ) => {
							displayOrderIndexByObject.TryGetValue( left, out int leftIndex );
							displayOrderIndexByObject.TryGetValue( right, out int rightIndex );
							return leftIndex.CompareTo( rightIndex );
						} );
						annotationDisplayLayerByObject[go] = layer;
						dirtyAnnotationDisplayLayers.Add( layer );
					}
				} else {
					// The chunk comes from the order index, so an object lands in the chunk for
					// that index block and draft flag.
					CurveDisplayOrderChunk chunk = GetOrCreateCurveChunk( IsDraftCurve( go ), orderIndex );
					chunk.Add( orderIndex, go );
					chunk.Dirty = true;
					curveDisplayOrderChunkByObject[go] = chunk;
				}
			}
			return true;
		}

		/// <summary>
		/// Accepts the same object kinds as TryAddVisibleObjects. It removes the object from its
		/// curve chunk and annotation cache and marks them dirty; it returns true if it removed it
		/// from at least one.
		/// </summary>
		internal bool TryRemoveObject( IGeoObject go )
		{
			if( go == null || buildDraftingCurveDisplayLists ) {
				return false;
			}
			if( go is not ICurve && go is not Text ) {
				return false;
			}
			if( go is Hatch || go is Dimension ) {
				return false;
			}

			bool removed = false;
			// The object must still be found in its chunk under its recorded order index; any
			// mismatch returns false.
			if( curveDisplayOrderChunkByObject.TryGetValue( go, out CurveDisplayOrderChunk? curveChunk ) && curveChunk != null ) {
				if( !displayOrderIndexByObject.TryGetValue( go, out int orderIndex ) ||
					!curveChunk.Objects.TryGetValue( orderIndex, out List<IGeoObject>? sameIndex ) ||
					sameIndex.RemoveAll( cachedObject => ReferenceEquals( cachedObject, go ) ) == 0 ) {
					return false;
				}
				// Removes an emptied index bucket so the chunk does not keep it.
				if( sameIndex.Count == 0 ) {
					curveChunk.Objects.Remove( orderIndex );
				}
				curveDisplayOrderChunkByObject.Remove( go );
				curveDisplayOrderObjects.Remove( go );
				curveChunk.Dirty = true;
				removed = true;
			}
			// Scans the whole layer list backwards, so every reference to the object is removed
			// without shifting indices still to be visited.
			if( annotationDisplayLayerByObject != null && dirtyAnnotationDisplayLayers != null && annotationDisplayLayerByObject.TryGetValue( go, out Layer? annotationLayer ) ) {
				if( annotationDisplayObjectsByLayer == null || !annotationDisplayObjectsByLayer.TryGetValue( annotationLayer, out List<IGeoObject>? cachedObjects ) ) {
					return false;
				}
				bool labelRemoved = false;
				for( int i = cachedObjects.Count - 1; i >= 0; i-- ) {
					if( ReferenceEquals( cachedObjects[i], go ) ) {
						cachedObjects.RemoveAt( i );
						labelRemoved = true;
					}
				}
				if( !labelRemoved ) {
					return false;
				}
				annotationDisplayLayerByObject.Remove( go );
				dirtyAnnotationDisplayLayers.Add( annotationLayer );
				removed = true;
			}
			// The order index is forgotten only once the object was removed somewhere.
			if( removed ) {
				displayOrderIndexByObject.Remove( go );
			}
			return removed;
		}

		/// <summary>
		/// Returns true when nothing is dirty or when all dirty parts were rebuilt; it returns
		/// false before painting anything if any dirty content no longer matches its owner, draft
		/// flag or layer.
		/// </summary>
		internal bool RebuildDirtyDisplayLists( IPaintTo3D paintTo3D )
		{
			if( paintTo3D == null ) {
				return false;
			}
			// Checks the dirty state once up front, so a call with nothing dirty touches no
			// painter state.
			bool hasDirtyCurveChunk = curveDisplayOrderChunks.Any( item => item != null && item.Dirty );
			bool hasDirtyAnnotationLayer = dirtyAnnotationDisplayLayers != null && dirtyAnnotationDisplayLayers.Count > 0;
			if( !hasDirtyCurveChunk && !hasDirtyAnnotationLayer ) {
				return true;
			}

			// Checks every dirty chunk in full first, so a failure partway leaves no list half
			// rebuilt.
			if( hasDirtyCurveChunk ) {
				foreach( CurveDisplayOrderChunk chunk in curveDisplayOrderChunks ) {
					if( chunk == null || !chunk.Dirty ) {
						continue;
					}
					foreach( IGeoObject go in chunk.Objects.Values.SelectMany( sameIndex => sameIndex ) ) {
						if( go == null || !ReferenceEquals( go.Owner, displayOrderOwner ) || IsDraftCurve( go ) != chunk.Draft ) {
							return false;
						}
					}
				}
			}
			// Only objects in the layer map are checked for owner and layer; other cached
			// annotations just need to be non-null.
			if( hasDirtyAnnotationLayer ) {
				if( annotationDisplayObjectsByLayer == null || annotationDisplayLayerByObject == null ) {
					return false;
				}
				foreach( Layer layer in dirtyAnnotationDisplayLayers ) {
					if( !annotationDisplayObjectsByLayer.TryGetValue( layer, out List<IGeoObject>? cachedObjects ) ) {
						return false;
					}
					for( int i = 0; i < cachedObjects.Count; i++ ) {
						IGeoObject go = cachedObjects[i];
						if( go == null ) {
							return false;
						}
						if( annotationDisplayLayerByObject.TryGetValue( go, out Layer? expectedLayer ) &&
							( !ReferenceEquals( go.Owner, displayOrderOwner ) || !ReferenceEquals( go.Layer ?? NullLayer, expectedLayer ) ) ) {
							return false;
						}
					}
				}
			}

			// Saves the painter state so the z-buffer and paint-mode changes below are restored
			// after the rebuild, even if painting throws.
			paintTo3D.PushState();
			try {
				if( hasDirtyCurveChunk ) {
					// Curves are rebuilt with the same settings Finish uses for them: curves-only
					// mode with the z-buffer off.
					paintTo3D.UseZBuffer( false );
					paintTo3D.PaintFaces( PaintTo3D.PaintMode.CurvesOnly );
					foreach( CurveDisplayOrderChunk chunk in curveDisplayOrderChunks ) {
						if( chunk != null && chunk.Dirty ) {
							BuildCurveChunk( paintTo3D, chunk );
						}
					}
				}
				if( hasDirtyAnnotationLayer ) {
					paintTo3D.PaintFaces( PaintTo3D.PaintMode.Annotations );
					paintTo3D.WriteToZBuffer( false );
					// Each dirty layer gets a freshly painted list holding every visible object
					// cached for it, not just the changed ones.
					foreach( Layer layer in dirtyAnnotationDisplayLayers ) {
						List<IGeoObject> cachedObjects = annotationDisplayObjectsByLayer[layer];
						paintTo3D.OpenList( "layout-layerAnnotationObjects-dirty" );
						for( int i = 0; i < cachedObjects.Count; i++ ) {
							IGeoObject go = cachedObjects[i];
							if( go.IsVisible ) {
								go.PaintTo3D( paintTo3D );
							}
						}
						IPaintTo3DList displayList = paintTo3D.CloseList();
						// The new list is stored before the old one is disposed, so the dictionary
						// never holds a disposed list.
						if( layerAnnotationDisplayList.TryGetValue( layer, out IPaintTo3DList? oldDisplayList ) ) {
							layerAnnotationDisplayList[layer] = displayList;
							oldDisplayList?.Dispose();
						} else {
							layerAnnotationDisplayList[layer] = displayList;
						}
					}
					dirtyAnnotationDisplayLayers.Clear();
				}
			} finally {
				paintTo3D.PopState();
			}
			return true;
		}

		/// <summary>
		/// Replays every chunk's lists in chunk-list order, so draft curves come before normal ones
		/// and lower indices before higher ones. Each list is shown when its layer is NullLayer,
		/// when no predicate is given or when the predicate accepts it.
		/// </summary>
		internal void PaintCurvesInDisplayOrder( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible, bool useZBuffer )
		{
			if( curveDisplayOrderChunks.Count == 0 ) {
				return;
			}
			paintTo3D.PushState();
			try {
				paintTo3D.UseZBuffer( useZBuffer );
				paintTo3D.PaintFaces( PaintTo3D.PaintMode.CurvesOnly );
				foreach( CurveDisplayOrderChunk chunk in curveDisplayOrderChunks ) {
					if( chunk == null ) {
						continue;
					}
					foreach( CurveDisplayOrderListItem item in chunk.DisplayLists ) {
						if( item?.DisplayList == null ) {
							continue;
						}
						if( ReferenceEquals( item.Layer, NullLayer ) || isLayerVisible == null || isLayerVisible( item.Layer ) ) {
							paintTo3D.List( item.DisplayList );
						}
					}
				}
			} finally {
				paintTo3D.PopState();
			}
		}

		/// <summary>
		/// A layer counts as visible if it is NullLayer, if no predicate is given or if the
		/// predicate returns true.
		/// </summary>
		private bool IsVisibleLayer( Layer layer, Func<Layer, bool>? isLayerVisible )
		{
			return ReferenceEquals( layer, NullLayer ) || isLayerVisible == null || isLayerVisible( layer );
		}

		/// <summary>
		/// Replays the face lists built by Finish for the visible layers.
		/// </summary>
		internal void PaintFaces( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerFaceDisplayList ) {
				if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					paintTo3D.List( pair.Value );
				}
			}
		}

		internal void PaintTransparent( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerTransparentDisplayList ) {
				if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					paintTo3D.List( pair.Value );
				}
			}
		}

		internal void PaintCurves( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerCurveDisplayList ) {
				if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					paintTo3D.List( pair.Value );
				}
			}
		}

		/// <summary>
		/// Replays annotations without writing depth, inside a pushed state, so the z-buffer and
		/// mode settings do not leak out.
		/// </summary>
		internal void PaintAnnotations( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			paintTo3D.PushState();
			try {
				paintTo3D.PaintFaces( PaintTo3D.PaintMode.Annotations );
				paintTo3D.WriteToZBuffer( false );
				foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerAnnotationDisplayList ) {
					if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
						paintTo3D.List( pair.Value );
					}
				}
			} finally {
				paintTo3D.PopState();
			}
		}

		internal void PaintDraftingCurves( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerDraftingCurveDisplayList ) {
				if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					paintTo3D.List( pair.Value );
				}
			}
		}

		/// <summary>
		/// Replaces the silhouette lists with one list per silhouette layer; with a null painter or
		/// null silhouettes the lists are just left empty.
		/// </summary>
		internal void SetDrawingSilhouettes( IPaintTo3D? paintTo3D, IEnumerable<DrawingSilhouetteCurve>? silhouettes )
		{
			// Entries that are null, or whose Curve is not an IGeoObject, are skipped.
			layerDrawingSilhouetteDisplayList.Clear();
			if( paintTo3D == null || silhouettes == null ) {
				return;
			}

			Dictionary<Layer, List<IGeoObject>> curvesByLayer = new();
			foreach( DrawingSilhouetteCurve silhouette in silhouettes ) {
				if( silhouette?.Curve is not IGeoObject curve ) {
					continue;
				}
				Layer layer = silhouette.Layer ?? NullLayer;
				if( !curvesByLayer.TryGetValue( layer, out List<IGeoObject>? curves ) ) {
					curves = new List<IGeoObject>();
					curvesByLayer[layer] = curves;
				}
				curves.Add( curve );
			}

			// Silhouettes are painted in black with the default line pattern. The settings are
			// applied with 1 and paired with -1 calls in finally, so these run even if painting
			// throws.
			paintTo3D.PaintFaces( PaintTo3D.PaintMode.CurvesOnly );
			paintTo3D.SetColor( Color.Black, 1 );
			paintTo3D.SetLinePattern( null, 1 );
			try {
				foreach( KeyValuePair<Layer, List<IGeoObject>> pair in curvesByLayer ) {
					paintTo3D.OpenList( "layout-drawing-silhouettes" );
					foreach( IGeoObject curve in pair.Value ) {
						using( DrawingEdgeAppearanceScope.ForCurve( curve ) ) {
							curve.PaintTo3D( paintTo3D );
						}
					}
					layerDrawingSilhouetteDisplayList[pair.Key] = paintTo3D.CloseList();
				}
			} finally {
				paintTo3D.SetLinePattern( null, -1 );
				paintTo3D.SetColor( Color.Black, -1 );
			}
		}

		/// <summary>
		/// Replays the silhouette lists built by SetDrawingSilhouettes for the visible layers.
		/// </summary>
		internal void PaintDrawingSilhouettes( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, IPaintTo3DList> pair in layerDrawingSilhouetteDisplayList ) {
				if( pair.Value != null && IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					paintTo3D.List( pair.Value );
				}
			}
		}

		/// <summary>
		/// Unscaled objects have no display list; they are painted directly on each call.
		/// </summary>
		internal void PaintUnscaled( IPaintTo3D paintTo3D, Func<Layer, bool>? isLayerVisible )
		{
			foreach( KeyValuePair<Layer, GeoObjectList> pair in layerUnscaledObjects ) {
				if( IsVisibleLayer( pair.Key, isLayerVisible ) ) {
					foreach( IGeoObject go in pair.Value ) {
						if( go != null ) {
							go.PaintTo3D( paintTo3D );
						}
					}
				}
			}
		}

		/// <summary>
		/// Rebuilds every display list from the collected buckets. Faces and transparent objects
		/// are painted in faces-only mode, curves with the z-buffer off, and annotations without
		/// depth writes. The repair cache is then built, and the drafting lists if enabled.
		/// </summary>
		public void Finish( IPaintTo3D paintTo3D )
		{
			// Clearing first means the lists afterwards reflect only the current buckets.
			layerFaceDisplayList.Clear();
			layerCurveDisplayList.Clear();
			layerTransparentDisplayList.Clear();
			layerAnnotationDisplayList.Clear();
			layerDraftingCurveDisplayList.Clear();
			layerDrawingSilhouetteDisplayList.Clear();
			ClearCurveDisplayOrderLists();

			// Transparent objects are painted in this same faces-only mode.
			paintTo3D.PaintFaces( PaintTo3D.PaintMode.FacesOnly );
			foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerFaceObjects ) {
				paintTo3D.OpenList( "layerFaceObjects" );
				foreach( IGeoObject go in pair.Value ) {
					go.PaintTo3D( paintTo3D );
				}
				layerFaceDisplayList[pair.Key] = paintTo3D.CloseList();
			}
			foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerTransparentObjects ) {
				paintTo3D.OpenList( "layerTransparentObjects" );
				foreach( IGeoObject go in pair.Value ) {
					go.PaintTo3D( paintTo3D );
				}
				layerTransparentDisplayList[pair.Key] = paintTo3D.CloseList();
			}

			// Curves do not write the z-buffer; the finally turns it back on even if painting
			// throws.
			paintTo3D.PaintFaces( PaintTo3D.PaintMode.CurvesOnly );
			paintTo3D.UseZBuffer( false ); // 基本は線を描くとき zBufferは書かない
			try {
				foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerCurveObjects ) {
					paintTo3D.OpenList( "layerCurveObjects" );
					foreach( IGeoObject go in pair.Value ) {
						BlockOverlapDisplay.PaintCurve( go, paintTo3D );
					}
					layerCurveDisplayList[pair.Key] = paintTo3D.CloseList();
				}
				// Draft curves are appended before normal ones. With the frame-cache path both end
				// up in the sorted chunk list, where draft chunks come first anyway.
				if( curveDisplayOrderObjects.Count > 0 ) {
					AppendCurveDisplayOrderLists( paintTo3D, curveDisplayOrderObjects.Where( IsDraftCurve ) );
					AppendCurveDisplayOrderLists( paintTo3D, curveDisplayOrderObjects.Where( go => !IsDraftCurve( go ) ) );
				}
			} finally {
				paintTo3D.UseZBuffer( true );
			}

			// Annotations are painted inside a pushed state, so these mode and depth settings are
			// restored before the drafting pass.
			paintTo3D.PushState();
			try {
				paintTo3D.PaintFaces( PaintTo3D.PaintMode.Annotations );
				paintTo3D.WriteToZBuffer( false );
				foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerAnnotationObjects ) {
					paintTo3D.OpenList( "layerAnnotationObjects" );
					foreach( IGeoObject go in pair.Value ) {
						go.PaintTo3D( paintTo3D );
					}
					layerAnnotationDisplayList[pair.Key] = paintTo3D.CloseList();
				}
			} finally {
				paintTo3D.PopState();
			}
			// Must come before the annotation buckets are cleared at the end.
			BuildAnnotationDisplayRepairCache();

			// The drafting lists combine the per-layer curves with the display-order objects,
			// grouped by each object's own layer, and paint them all in black.
			if( buildDraftingCurveDisplayLists ) {
				Dictionary<Layer, List<IGeoObject>> draftingLists = new Dictionary<Layer, List<IGeoObject>>();
				foreach( KeyValuePair<Layer, List<IGeoObject>> pair in layerCurveObjects ) {
					draftingLists[pair.Key] = new List<IGeoObject>( pair.Value );
				}
				foreach( IGeoObject go in curveDisplayOrderObjects ) {
					if( go == null ) {
						continue;
					}
					Layer layer = go.Layer ?? NullLayer;
					if( !draftingLists.TryGetValue( layer, out List<IGeoObject>? objects ) ) {
						objects = new List<IGeoObject>();
						draftingLists[layer] = objects;
					}
					objects.Add( go );
				}
				paintTo3D.PaintFaces( PaintTo3D.PaintMode.CurvesOnly );
				paintTo3D.SetColor( Color.Black, 1 );
				paintTo3D.SetLinePattern( null, 1 );
				try {
					foreach( KeyValuePair<Layer, List<IGeoObject>> pair in draftingLists ) {
						paintTo3D.OpenList( "layout-drafting-curves" );
						foreach( IGeoObject go in pair.Value ) {
							BlockOverlapDisplay.PaintCurve( go, paintTo3D );
						}
						layerDraftingCurveDisplayList[pair.Key] = paintTo3D.CloseList();
					}
				} finally {
					paintTo3D.SetLinePattern( null, -1 );
					paintTo3D.SetColor( Color.Black, -1 );
				}
			}

			// Emptying the buckets means objects must be added again before the next Finish. The
			// unscaled objects, display-order objects and order indices are kept.
			layerFaceObjects.Clear();
			layerCurveObjects.Clear();
			layerTransparentObjects.Clear();
			layerAnnotationObjects.Clear();
		}


		/// <summary>
		/// An object with a null layer is filed under NullLayer.
		/// </summary>
		void ICategorizedDislayLists.Add( Layer layer, bool addToFace, bool addToLinear, IGeoObject go )
		{
			if( layer == null ) {
				layer = NullLayer;
			}

			// Unscaled objects go only to their own list, whatever the face and linear flags say.
			if( go is UnscaledGeoObject ) {
				if( !layerUnscaledObjects.TryGetValue( layer, out GeoObjectList? list ) ) {
					list = new GeoObjectList();
					layerUnscaledObjects[layer] = list;
				}
				list.Add( go );
				return;
			}

			// An object can be both a face and a linear object, and then it is added to both.
			if( addToFace ) {
				if( !layerFaceObjects.TryGetValue( layer, out List<IGeoObject>? list ) ) {
					list = new List<IGeoObject>();
					layerFaceObjects[layer] = list;
				}
				list.Add( go );
			}

			// Owned curves, texts and dimensions, but not hatches, take the display-order path
			// instead of the per-layer curve list.
			if( addToLinear ) {
				bool isPlanningCurve = displayOrderOwner != null &&
					ReferenceEquals( go.Owner, displayOrderOwner ) &&
					( go as Hatch == null ) &&
					( go as ICurve != null || go as Text != null || go as Dimension != null );
				if( isPlanningCurve ) {
					curveDisplayOrderObjects.Add( go );
					// The index is the current order index when it is set. Otherwise it is the
					// number of objects already indexed, so three indexed objects give the next
					// one index 3.
					displayOrderIndexByObject[go] = currentDisplayOrderIndex >= 0 ? currentDisplayOrderIndex : displayOrderIndexByObject.Count;
				} else if( !layerCurveObjects.TryGetValue( layer, out List<IGeoObject>? list ) ) {
					list = new List<IGeoObject>();
					layerCurveObjects[layer] = list;
					list.Add( go );
				} else {
					list.Add( go );
				}
			}
			// Objects that are neither faces nor linear are treated as transparent.
			if( !addToFace && !addToLinear ) {
				if( !layerTransparentObjects.TryGetValue( layer, out List<IGeoObject>? list ) ) {
					list = new List<IGeoObject>();
					layerTransparentObjects[layer] = list;
				}
				list.Add( go );
			}
		}

		/// <summary>
		/// Null objects are ignored, and a null layer becomes NullLayer.
		/// </summary>
		void ICategorizedDislayLists.AddAnnotation( Layer layer, IGeoObject go )
		{
			if( go == null ) {
				return;
			}
			if( layer == null ) {
				layer = NullLayer;
			}
			if( !layerAnnotationObjects.TryGetValue( layer, out List<IGeoObject>? list ) ) {
				list = new List<IGeoObject>();
				layerAnnotationObjects[layer] = list;
			}
			list.Add( go );
			// Owned annotations get an order index, so TryAddVisibleObjects can later sort text
			// into the cached layer list beside them.
			if( ReferenceEquals( go.Owner, displayOrderOwner ) ) {
				displayOrderIndexByObject[go] = currentDisplayOrderIndex >= 0 ? currentDisplayOrderIndex : displayOrderIndexByObject.Count;
			}
		}
	}
}
