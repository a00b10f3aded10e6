// Namespaces that Site.cs imports but of which it calls nothing: the web references to authentication.asmx,
// sites.asmx and twfcamsite.asmx, and the object-model and user-state folders. They stay empty.
namespace DraraVan.WSSAuth { }
namespace DraraVan.WSSSites { }
namespace DraraVan.TWFCAMSite { }
namespace DraraVan.Utilities.WSSObjectModel { }
namespace DraraVan.Connectors.UserStates { }
