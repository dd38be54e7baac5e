<%@ Application Inherits="SecureSOAPNodeChain.Global" %>
