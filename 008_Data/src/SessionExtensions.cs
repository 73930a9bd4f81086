namespace Data {
    public static class SessionExtensions {
        public static T Execute<T>(this ISession session, IQuery<T> query) {
            return query.Execute(session);
        }
    }
}
