/*
 * A value-equality key for a client and session pair, so that two separately built keys with the
 * same ids are equal and hash alike in dictionaries and sets.
 */
using System;

namespace Server.Services
{
    public class ClientKey : IEquatable<ClientKey>
    {
        public int ClientId { get; }
        public int SessionId { get; }

        public ClientKey(int clientId, int sessionId)
        {
            SessionId = sessionId;
            ClientId = clientId;
        }

        public bool Equals(ClientKey other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return ClientId == other.ClientId && SessionId == other.SessionId;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(obj, null))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // The exact type check means an instance of a derived type never equals a ClientKey.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((ClientKey)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // unchecked lets the multiplication wrap instead of throwing on overflow; for
                // example, (1, 2) gives 397 ^ 2 = 399.
                return (ClientId * 397) ^ SessionId;
            }
        }

        public static bool operator ==(ClientKey left, ClientKey right)
        {
            // The static object.Equals handles nulls first, so two null keys compare equal and a
            // null against a key does not.
            return Equals(left, right);
        }

        public static bool operator !=(ClientKey left, ClientKey right)
        {
            return !Equals(left, right);
        }
    }
}
