// The Packager namespace that four files import (nothing of it is used): its classes stand in the Workspace (024).
namespace WeldeMex.Aceit.Packager { }
