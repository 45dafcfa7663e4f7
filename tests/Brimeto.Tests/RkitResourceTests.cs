using System.Collections;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Brimeto.Technology.Rkit;
using Xunit;
using ValueType = Brimeto.Technology.Rkit.ValueType;

namespace Brimeto.Tests
{
    public class RkitResourceTests
    {
        // The caller of the library hands in its grammar: one object type "part" with a height and repeatable labels.
        private sealed class PartGrammar : IGrammar
        {
            public Hashtable Objects { get; } = new Hashtable();

            public void Init()
            {
                Objects["part"] = new ObjectList("part", "part", null, 0, new[]
                {
                    new AttributeList("HEIGHT", new Domain(ValueType.Double, null, null, "d"), Aflag.None, -1, -1d, null),
                    new AttributeList("COUNT", new Domain(ValueType.Int, null, null, "i"), Aflag.None, -1, -1d, null),
                    new AttributeList("LABEL", new Domain(ValueType.String, null, null, "s"), Aflag.Repeatable, -1, -1d, null),
                    new AttributeList("TAGS", new Domain(ValueType.List, new Domain(ValueType.Name, null, null, "n"), null, "l"), Aflag.None, -1, -1d, null),
                }, null);
            }
        }

        private static Resource Load(string text)
        {
            var file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".rsc");
            File.WriteAllText(file, text);
            var resource = new Resource();
            resource.SetGrammar(new PartGrammar());
            resource.LoadAsText(file);
            return resource;
        }

        private const string Text = "/* a leg member */\npart leg1\n{\n    HEIGHT = 12.5;\n    COUNT = 4;\n    LABEL = \"L \\\"a\\\"\";\n    LABEL = \"second\";\n};\n";

        [Fact]
        public void TextResourceIsParsedAndWrittenBack()
        {
            var resource = Load(Text);
            var leg = resource.Find("part", "leg1");

            Assert.Equal(12.5, (double)leg.GetAttribute("HEIGHT"));
            Assert.Equal(4, (int)leg.GetAttribute("COUNT"));
            Assert.Equal(2, leg.GetAttributeCount("LABEL"));
            Assert.Equal("second", leg.GetAttribute("LABEL", 1));

            var copy = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".rsc");
            resource.SaveAsText(copy, Encoding.UTF8);
            var again = Load(File.ReadAllText(copy)).Find("part", "leg1");
            Assert.Equal(leg.GetAttribute("LABEL", 0), again.GetAttribute("LABEL", 0));
            Assert.Equal(12.5, (double)again.GetAttribute("HEIGHT"));
        }

        [Fact]
        public void BinaryFormIsReadAndSavedBack()
        {
            var input = Encoding.ASCII.GetBytes("RES 1.0\n5 part\0leg1\0COUNT\0LABEL\0HEIGHT\0O1 2 a3 I4 a5 D12.75 A4 2 S2 1 o$");
            var resource = new Resource();
            resource.SetGrammar(new PartGrammar());
            resource.Load(input);
            var leg = resource.Find("part", "leg1");
            Assert.Equal(4, (int)leg.GetAttribute("COUNT"));
            Assert.Equal("part", leg.GetAttribute("LABEL", 0));

            Assert.True(resource.Save(out byte[] bytes));
            var again = new Resource();
            again.SetGrammar(new PartGrammar());
            again.Load(bytes);
            Assert.Equal(4, (int)again.Find("part", "leg1").GetAttribute("COUNT"));
            Assert.Equal("leg1", again.Find("part", "leg1").GetAttribute("LABEL", 1));
            Assert.Equal(12.75, (double)again.Find("part", "leg1").GetAttribute("HEIGHT"));
        }

        [Fact]
        public void ListWithOneValueIsSavedInBinaryForm()
        {
            var resource = new Resource();
            resource.SetGrammar(new PartGrammar());
            resource.Load(Encoding.ASCII.GetBytes("RES 1.0\n4 part\0leg1\0TAGS\0top\0O1 2 a3 N4 o$"));
            Assert.True(resource.Save(out byte[] bytes));
            var again = new Resource();
            again.SetGrammar(new PartGrammar());
            again.Load(bytes);
            Assert.Equal("top", again.Find("part", "leg1").GetAttribute("TAGS"));
        }

        [Fact]
        public void BinaryFormWithAnUnknownTagIsRefused()
        {
            var resource = new Resource();
            resource.SetGrammar(new PartGrammar());
            Assert.ThrowsAny<System.Exception>(() => resource.Load(Encoding.ASCII.GetBytes("RES 1.0\n0 X$")));
        }

        [Fact]
        public void UnclosedBlockCommentEndsTheLoad()
        {
            var load = Task.Run(() => Assert.ThrowsAny<System.Exception>(() => Load("/* a leg member")));
            Assert.True(load.Wait(5000));
        }

        [Fact]
        public void RepeatedValueIsReadBackWithoutGrammar()
        {
            var leg = new Resource().Add("part", "leg1");
            leg.SetAttribute("LABEL", "a", 0);
            leg.SetAttribute("LABEL", "b", 1);
            Assert.Equal("b", leg.GetAttribute("LABEL", 1));
        }

        [Fact]
        public void ShallowCopyTakesTheChildren()
        {
            var tower = new Resource().Add("tower", "t1");
            var leg = tower.AddChild("leg", "l1");
            Assert.Same(leg, Assert.Single(tower.Copy(null, "t2", true).ChildList));
        }

        [Fact]
        public void DeletedObjectIsNoLongerFound()
        {
            var resource = Load(Text);
            resource.Delete("part", "leg1");
            Assert.Null(resource.Find("part", "leg1"));
        }
    }
}
