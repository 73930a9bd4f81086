/*
 * Redeclares ToString and Equals; every class already has public versions of both from object, so
 * any class can satisfy them.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public interface ITermString
{
	string ToString();
	bool Equals(object obj);
}
