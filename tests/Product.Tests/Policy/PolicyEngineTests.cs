using System;
using System.Linq;
using System.Text;
using Definitions;
using PolicyEngine;
using Xunit;
using Action = PolicyEngine.Action;

namespace Product.Tests.Policy
{
    public class PolicyEngineTests
    {
        private static readonly byte[] Salt = { 1, 2, 3, 4, 5, 6, 7, 8 };

        private static Item MakeItem(TermType type, Triggers triggers, params string[] words)
        {
            var terms = words.Select(w => type == TermType.Encrypted ? (ITermString)new EncryptedString(w, false) : new HashedString(w, Salt));
            return new Item(Guid.NewGuid(), terms, "desc", "author", CaptureSeverity.Severe, new[] { new Action(ActionType.TakeScreenShot) }, type, triggers);
        }

        private static ManagedPolicy MakePolicy(params Item[] items) =>
            new ManagedPolicy(Guid.NewGuid(), "Policy", 3, new DateTime(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc), Salt, items);

        [Fact]
        public void Xml_RoundTripsPoliciesAndTheirOverlays()
        {
            var policy = MakePolicy(MakeItem(TermType.Hashed, Triggers.Word | Triggers.Url, "bad", "word"), MakeItem(TermType.Encrypted, Triggers.All, "secret"));
            var policies = new ManagedPolicies(new[] { policy });
            var disabled = policy.Items.First();
            policies.DisableItem(policy.Uuid.ToString(), disabled.Uuid.ToString());

            var read = ManagedPolicies.FromXmlString(policies.ToXmlString(Encoding.UTF8));
            var readPolicy = read.Single();
            Assert.Equal(policy.Uuid, readPolicy.Uuid);
            Assert.Equal(policy.Time, readPolicy.Time.ToUniversalTime());
            Assert.Equal(policy.Items.Select(i => i.Words.Select(w => w.ToString())), readPolicy.Items.Select(i => i.Words.Select(w => w.ToString())));
            Assert.Equal(Triggers.Word | Triggers.Url, readPolicy.Items.First().Triggers);
            Assert.Equal("secret", ((EncryptedString)readPolicy.Items.Last().Words.Single()).PlainText());

            var fresh = ManagedPolicies.FromXmlString(new ManagedPolicies(new[] { policy }).Serialise().ToString());
            fresh.EnableItem(fresh.Single().Items.First());
            Assert.True(fresh.Single().Items.First().Enabled);
            fresh.DeserialiseOverlays(policies.OverlaysToXmlString(Encoding.UTF8));
            Assert.False(fresh.Single().Items.First().Enabled);
            Assert.True(fresh.Single().Items.Last().Enabled);
        }

        [Fact]
        public void ItemCommands_ReportWhetherTheItemChanged()
        {
            var policy = MakePolicy(MakeItem(TermType.Hashed, Triggers.All, "x"));
            var policies = new ManagedPolicies(new[] { policy });
            var itemId = policy.Items.Single().Uuid;

            Assert.Equal(ItemUpdateState.ItemNotChanged, new EnableItemCommand().UpdateItem(policies, policy.Uuid, itemId));
            Assert.Equal(ItemUpdateState.ItemChanged, new DisableItemCommand().UpdateItem(policies, policy.Uuid, itemId));
            Assert.False(policy.Items.Single().Enabled);
            Assert.Equal(ItemUpdateState.ItemNotChanged, new DisableItemCommand().UpdateItem(policies, policy.Uuid, itemId));
            Assert.Equal(ItemUpdateState.ItemNotChanged, new EnableItemCommand().UpdateItem(policies, policy.Uuid, Guid.NewGuid()));
            Assert.Equal(ItemUpdateState.ItemChanged, new EnableItemCommand().UpdateItem(policies, policy.Uuid, itemId));
            Assert.True(policy.Items.Single().Enabled);
        }

        [Fact]
        public void Test_MatchesInclusionTermsByIcuWordsAndEncryptedTermsByPlainText()
        {
            var inclusion = MakeItem(TermType.Inclusion, Triggers.All, "bad", "word");
            var hashed = MakeItem(TermType.Hashed, Triggers.All, "other");
            var encrypted = MakeItem(TermType.Encrypted, Triggers.Caption, "Secret Plan");
            var policies = new[] { MakePolicy(inclusion, hashed, encrypted) };

            var results = new PolicyTester().Test(policies, "He typed a BAD Word.about our secret plans", Triggers.Caption).ToList();

            Assert.Equal(2, results.Count);
            Assert.Equal("bad word", results.Single(r => r.Item == inclusion).Term);
            Assert.Equal("secret plan", results.Single(r => r.Item == encrypted).Term);
        }

        [Fact]
        public void Test_MatchesAPolicyOfHashedWordsOnly_UnderBothNamesOfTheTermType()
        {
            foreach (var type in new[] { TermType.Hashed, TermType.Inclusion })
            {
                var item = MakeItem(type, Triggers.All, "buy", "drugs");
                Assert.Equal("buy drugs", new PolicyTester().Test(new[] { MakePolicy(item) }, "I want to BUY Drugs tonight").Single().Term);
            }
        }

        [Fact]
        public void Test_SkipsDisabledItemsOtherTriggersAndNonAdjacentWords()
        {
            var inclusion = MakeItem(TermType.Inclusion, Triggers.All, "bad", "word");
            var encrypted = MakeItem(TermType.Encrypted, Triggers.Url, "secret");
            var policy = MakePolicy(inclusion, MakeItem(TermType.Hashed, Triggers.All, "other"), encrypted);
            var tester = new PolicyTester();

            Assert.Empty(tester.Test(new[] { policy }, "a word that is bad, a secret", Triggers.Content));
            new ManagedPolicies(new[] { policy }).DisableItem(inclusion);
            Assert.Empty(tester.Test(new[] { policy }, "bad word", Triggers.Content));
        }

        [Fact]
        public void DescriptionEncrypter_DecryptsWithTheMatchedTerm()
        {
            var item = MakeItem(TermType.Inclusion, Triggers.All, "bad", "word");
            var encrypted = new DescriptionEncrypter().Encrypt("bad word", item.Words, "Bullying language");
            var withDescription = new Item(item.Uuid, item.Words, encrypted, "author", CaptureSeverity.Minor, new Action[0], TermType.Inclusion);
            var result = new PolicyTester().Test(new[] { MakePolicy(withDescription, MakeItem(TermType.Hashed, Triggers.All, "x")) }, "Bad word!").Single();

            Assert.Equal("Bullying language", result.DecryptDescription());
        }
    }
}
