/*
 * Builds, per entity type, an action that shifts an entity's ids into a band for its database.
 * Database index n adds n × 5,000,000,000. The five listed types shift both Id and CommonId, and
 * any other type shifts Id only.
 */
using System;
using Data;
using Data.Models;
using Data.PseudoModels;
using Capture = Data.PseudoModels.Capture;

namespace Server.Data
{
    public class TransformFactory : ITransformFactory
    {
        private const long DatabaseIndexIncrement = 5000000000;

        /// <summary>
        /// The type is chosen from the single entity passed in, yet StreamableDataSource applies
        /// the returned action to every item it releases. A null entity matches no `is` test and
        /// gets the default action.
        /// </summary>
        public Action<IEntity> GetActionForEntityType(IEntity entity, int index)
        {
            if (entity is CommonIdToGroup)
                return TransformCommonIdToGroup(index);

            if (entity is Capture)
                return TransformCapture(index);

            if (entity is Window)
                return TransformWindow(index);

            if (entity is Application)
                return TransformApplication(index);

            if (entity is Website)
                return TransformWebsite(index);

            return DefaultEntityTransformation(index);
        }

        private static Action<IEntity> TransformCommonIdToGroup(int index)
        {
            return entity =>
            {
                var commonIdToGroup = (entity as CommonIdToGroup);
                // Example: index 2 and Id 42 give 10,000,000,042. The long constant makes the
                // product long, so the int index cannot overflow it.
                commonIdToGroup.Id = commonIdToGroup.Id + (index * DatabaseIndexIncrement);
                commonIdToGroup.CommonId = commonIdToGroup.CommonId + (index * DatabaseIndexIncrement);
            };
        }

        private static Action<IEntity> TransformWindow(int index)
        {
            return entity =>
            {
                var window = (entity as Window);
                window.Id = window.Id + (index * DatabaseIndexIncrement);
                window.CommonId = window.CommonId + (index * DatabaseIndexIncrement);
            };
        }

        private static Action<IEntity> TransformApplication(int index)
        {
            return entity =>
            {
                var application = (entity as Application);
                application.Id = application.Id + (index * DatabaseIndexIncrement);
                application.CommonId = application.CommonId + (index * DatabaseIndexIncrement);
            };
        }

        private static Action<IEntity> TransformWebsite(int index)
        {
            return entity =>
            {
                var website = (entity as Website);
                website.Id = website.Id + (index * DatabaseIndexIncrement);
                website.CommonId = website.CommonId + (index * DatabaseIndexIncrement);
            };
        }

        private static Action<IEntity> TransformCapture(int index)
        {
            return entity =>
            {
                var capture = (entity as Capture);
                capture.Id = capture.Id + (index * DatabaseIndexIncrement);
                capture.CommonId = capture.CommonId + (index * DatabaseIndexIncrement);
            };
        }

        private static Action<IEntity> DefaultEntityTransformation(int index)
        {
            // Unlisted types have only Id shifted; their CommonId is left as it was.
            return current =>
            {
                current.Id = current.Id + (index * DatabaseIndexIncrement);
            };
        }
    }
}
