namespace RalveLin
{
	/// <summary>One row of the Block-count report: a drawing Block, the lookup parameter value
	/// found on its BlockRef references, and the number of references carrying it.</summary>
	public sealed class BlockCountRow
	{
		/// <summary>Block name.</summary>
		public string BlockName { get; internal set; }
		/// <summary>Chosen lookup parameter NAME, e.g. "Description".</summary>
		public string LookupParameter { get; internal set; }
		/// <summary>Parameter value found on the Block's references;
		/// null/empty = references present but carrying no such parameter.</summary>
		public string LookupName { get; internal set; }
		/// <summary>Number of BlockRef references of this Block carrying this value.</summary>
		public long Count { get; internal set; }
		/// <summary>
		/// Shallow copy; all members are strings or a long, so the copy shares nothing mutable.
		/// </summary>
		internal BlockCountRow Copy()=>(BlockCountRow)MemberwiseClone();
	}
}
