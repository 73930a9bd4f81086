namespace Data {
	public class IndexRange {
		public long Id { get; set; }
		public long ItemCount { get; set; }
		public long NextStartId;

		public override string ToString() {
			return string.Format("{0}: {1}, {2}: {3}, {4}: {5}",
													 "NextStartId", NextStartId, "Id", Id,
													 "ItemCount", ItemCount);
		}
	}
}
