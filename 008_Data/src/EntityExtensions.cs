namespace Data {
    public static class EntityExtensions {
        public static DatabaseIndexed<T> ToDatabaseIndexed<T>(this T entity, long databaseId) {
            return new DatabaseIndexed<T>(entity, databaseId);
        }
    }
}
