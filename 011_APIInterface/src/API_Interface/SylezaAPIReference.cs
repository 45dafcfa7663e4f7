// 007_SylezaAPI also declares a Point3D in the global namespace, which would
// hide API_Interface.Geometry.Point3D in every file that imports API_Interface.Geometry. 007 is
// therefore referenced under the extern alias SylezaAPI, and its Syleza_API namespace is brought
// back here for all files: qualified (Syleza_API.Profile_FuncionalityLayer...) and imported.
extern alias SylezaAPI;
global using Syleza_API = SylezaAPI::Syleza_API;
global using SylezaAPI::Syleza_API;
