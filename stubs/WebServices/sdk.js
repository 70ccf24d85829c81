// Stands in for the Facebook JavaScript SDK (connect.facebook.net/en_US/sdk.js) with only what the
// admin Facebook pages use: FB.init, FB.login, FB.getLoginStatus, FB.api('/me') and FB.logout.
// It stands in for a sign-in service, so it checks nothing: FB.login always connects and hands the
// page a user token, kept in sessionStorage until FB.logout.
(function () {
  var key = 'facebook_stand_in_token';
  function status() {
    var token = sessionStorage.getItem(key);
    return token ? { status: 'connected', authResponse: { userID: '1', accessToken: token } }
                 : { status: 'unknown', authResponse: null };
  }
  window.FB = {
    init: function () {},
    getLoginStatus: function (callback) { callback(status()); },
    login: function (callback) {
      sessionStorage.setItem(key, 'user-token-' + Date.now());
      if (callback) callback(status());
    },
    logout: function (callback) {
      sessionStorage.removeItem(key);
      if (callback) callback(status());
    },
    api: function () { arguments[arguments.length - 1]({ id: '1', name: 'Facebook User' }); }
  };
  if (window.fbAsyncInit) window.fbAsyncInit();
})();
