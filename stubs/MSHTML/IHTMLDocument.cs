// Stand-in for the COM type library MSHTML (Internet Explorer's document object model), which no
// registry serves: only the document interfaces that callers name, with the document title.
// Documents come from a running Internet Explorer window through oleacc's ObjectFromLresult.
namespace MSHTML
{
    public interface IHTMLDocument
    {
    }

    public interface IHTMLDocument2 : IHTMLDocument
    {
        string title { get; set; }
    }

    public interface HTMLDocument : IHTMLDocument2
    {
    }
}
