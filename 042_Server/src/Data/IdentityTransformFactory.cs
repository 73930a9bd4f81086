/*
 * Supplies a per-entity action that leaves every entity unchanged, whatever the entity or database
 * index.
 */
using System;
using Data;

namespace Server.Data
{
    public class IdentityTransformFactory : ITransformFactory
    {
        public Action<IEntity> GetActionForEntityType(IEntity entity, int index)
        {
            return e => { };
        }
    }
}
