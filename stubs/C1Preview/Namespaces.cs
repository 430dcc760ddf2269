// Stand-in for ComponentOne's C1Preview: the report namespaces that files import; nothing in them is called.
namespace C1.C1Report { }
namespace C1.C1Report.Design { }
namespace C1.Win.C1Report { }
