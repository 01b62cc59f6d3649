using System;
using System.Net.WebSockets;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;

namespace WelsaLio.WS;
/// <summary>
/// A middleware that negotiates a web socket.
/// </summary>
/// <remarks>
/// Please take a look at the implementation before reusing it, I haven't piped much though into this one.
/// </remarks>
public abstract class WebSocketsMiddleware
{
    private readonly bool _supportMultipleMiddlewares;
    private readonly Func<HttpContext, Func<Task>, Task> _middleware;
    private readonly byte[] _invalidEndpointResponse = System.Text.Encoding.UTF8.GetBytes("Invalid WebSockets endpoint");

    /// <summary>
    /// Initializes a new instance of the <see cref="WebSocketsMiddleware"/> class.
    /// </summary>
    /// <param name="supportMultipleMiddlewares">Specifies if this middleware is intended for multiple middleware structures.</param>
    public WebSocketsMiddleware(bool supportMultipleMiddlewares)
    {
        // The delegate is created once here so every read of Middleware returns the same instance
        // bound to this object.
        _middleware = InvokeAsync;
        _supportMultipleMiddlewares = supportMultipleMiddlewares;
    }

    private async Task InvokeAsync(HttpContext context, Func<Task> next)
    {
        // Only the exact path "/ws" is handled; any other path either falls through to the next
        // middleware or is rejected, depending on the constructor flag.
        if (context.Request.Path == "/ws")
        {
            if (context.WebSockets.IsWebSocketRequest)
            {
                // Returns once the handshake completes; the socket is then handed to the derived
                // class.
                var webSocket = await context.WebSockets.AcceptWebSocketAsync().ConfigureAwait(false);
                await OnWebSocketRequestAsync(webSocket).ConfigureAwait(false);
            }
            else
            {
                // A plain HTTP request to "/ws" is never passed on to the next middleware, even
                // when multiple middlewares are supported.
                await SendInvalidSocketWebpointAsync(context);
            }
        }
        else if (_supportMultipleMiddlewares)
        {
            await next().ConfigureAwait(false);
        }
        else
        {
            // Without multiple-middleware support this handler is terminal: every non-"/ws"
            // request gets the 400 response and next is never called.
            await SendInvalidSocketWebpointAsync(context);
        }
    }

    /// <summary>
    /// Handles the transport
    /// </summary>
    protected abstract Task OnWebSocketRequestAsync(WebSocket webSocket);

    /// <summary>
    /// Writes a response with a http code of 400 and the body "Invalid Websockets endpoint". You can override this to provide your own response.
    /// </summary>
    /// <remarks>
    /// Please note that this method supports overriding.
    /// </remarks>
    protected virtual Task SendInvalidSocketWebpointAsync(HttpContext context)
    {
        // The status code must be set before the body is written, since writing starts the
        // response.
        context.Response.StatusCode = 400;
        return context.Response.Body.WriteAsync(_invalidEndpointResponse, 0, _invalidEndpointResponse.Length);
    }

    /// <summary>
    /// The middleware providing the <see cref="WebSocket"/>.
    /// </summary>
    public Func<HttpContext, Func<Task>, Task> Middleware => _middleware;
}
