/*
 * Keeps one prototype translator per provider name and hands out a new instance of the matching
 * type on each request, so callers never share a translator or its connection.
 */
using System;
using System.Collections.Generic;
using DataAccessLayer.Exceptions.Connection.Abstraction;

namespace DataAccessLayer.Connection.Abstraction
{
    public class TranslatorFactory
    {
        private Dictionary<string, DBOpTranslatorBase> translators { get; set; }

        public TranslatorFactory()
        {
            this.translators = new Dictionary<string, DBOpTranslatorBase>();
            RegisterAllProviders();
        }

        private void RegisterAllProviders()
        {
            RegisterDBProvider(new SQLiteOPTranslator());
            RegisterDBProvider(new SQLServerOPTranslator());
        }

        private void RegisterDBProvider(DBOpTranslatorBase translator)
        {
            // A translator whose Provider is already registered is ignored, so the first
            // registration wins.
            if (!this.translators.ContainsKey(translator.Provider))
            {
                this.translators.Add(translator.Provider, translator);
            }
        }

        public DBOpTranslatorBase GetTranslator(string providerName)
        {
            DBOpTranslatorBase translator;
            if (this.translators.TryGetValue(providerName, out translator))
            {
                // Activator.CreateInstance needs a public parameterless constructor; lookup is by
                // exact, case-sensitive name, such as SQLServer.
                return (DBOpTranslatorBase)Activator.CreateInstance(translator.GetType());
            }
            else
            {
                throw new TranslatorNotFoundException(providerName);
            }
        }
    }
}
