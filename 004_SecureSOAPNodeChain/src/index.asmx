<%@ WebService Class="SecureSOAPNodeChain.index" %>
