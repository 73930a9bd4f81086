namespace DataAccessLayer.Connection
{
	using System;
	using System.Collections.Generic;
	using System.Linq;

	public class Permissions : IEquatable<Permissions>
	{
		// Contains a list of individual permissions
		private List<PermissionType> permissions;

		// Default constructor
		// Initializes the permissions list
		public Permissions()
		{
			this.permissions = new List<PermissionType>();
		}

		//Checks whether there are a particular permission
		public bool HasPermission(PermissionType type)
		{
			return this.permissions.Contains(type);
		}

		//Adds a permission if it is not already present
		public void AddPermission(PermissionType type)
		{
			if (!this.permissions.Contains(type))
			{
				this.permissions.Add(type);
			}
		}

		//Removes a permission
		public void RemovePermission(PermissionType type)
		{
			this.permissions.Remove(type);
		}

		// Static Methods
		// Static methods for creating permission sets

		public static Permissions CreatePermissionSetWithAll()
		{
			var pset = new Permissions();
			foreach (PermissionType type in Enum.GetValues(typeof(PermissionType)))
			{
				pset.AddPermission(type);
			}

			return pset;
		}

		// Equality methods
		// Will check whether this set and another set contain
		// the exact same permissions 
		public bool Equals(Permissions other)
		{
			if (other == null)
			{
				return false;
			}

			other.permissions.Sort();
			this.permissions.Sort();

			return this.permissions.SequenceEqual(other.permissions);
		}
	}
}
