/*
 * Gives the action to apply to an entity, based on that entity and its index.
 */
using System;
using Data;

namespace Server.Data
{
    public interface ITransformFactory
    {
        Action<IEntity> GetActionForEntityType(IEntity entity, int index);
    }
}
